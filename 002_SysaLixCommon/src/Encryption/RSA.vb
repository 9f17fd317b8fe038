' Wraps RSACryptoServiceProvider to create XML key pairs, extract public keys, and encrypt or
' decrypt text as UTF-16 bytes with PKCS#1 v1.5 padding, returning Base64. Encrypt and Decrypt
' take the key on each call. Encrypt64 and Decrypt64 read the keyPair and publicKey fields and use
' GetSubBytes to split data into chunks, so they handle text longer than one RSA block. Every
' encrypt or decrypt method loads its key into the rsaProvider field. Failures are rethrown with
' messages built from Strings, except in Decrypt, which shows a message box and returns an empty
' string.
Imports System.Security.Cryptography
Imports System.Text

Namespace Encryption
'Наш Класс для Шифрования и Дешифрования
Public Class RSA

    Private rsaProvider As New RSACryptoServiceProvider
    Private uEncode As New UnicodeEncoding
    ''' <summary>
    ''' Key size in bits used by CreateKeyPair; 1024 bits gives a 128-byte modulus.
    ''' </summary>
    Public keyLenght As Integer = 1024
    Public publicKey As String
    ''' <summary>
    ''' Full XML key including the private part; Decrypt64 imports it, and Encrypt64 derives
    ''' publicKey from it when publicKey is Nothing.
    ''' </summary>
    Public keyPair As String

    Public Property Protector() As RSACryptoServiceProvider
        Get
            Return rsaProvider
        End Get
        Set(ByVal value As RSACryptoServiceProvider)
            rsaProvider = value
        End Set
    End Property

    Function CreateKeyPair() As String
        Try
            Dim rsaKey As New RSACryptoServiceProvider(keyLenght)
            ' Passing True includes the private parameters, so the XML is a full pair usable by
            ' Decrypt, Decrypt64 and GetPublicKey.
            CreateKeyPair = rsaKey.ToXmlString(True)
            rsaKey.Clear()
        Catch ex As Exception
            Dim MethodName As String = System.Reflection.MethodBase.GetCurrentMethod.Name
            Throw New System.Exception(Strings.ErrorIn & MethodName & " " & Strings.TTCreateKeyPair & vbNewLine & _
                Strings.ErrorDetails & vbNewLine & Logger.FixIt.ErrorDetails(ex))
        End Try
    End Function

    Function GetPublicKey(ByVal publicPrivateKey As String) As String
        Dim rsaKey As New RSACryptoServiceProvider
        rsaKey.FromXmlString(publicPrivateKey)
        ' Passing False keeps only the modulus and exponent, so the result can encrypt but not
        ' decrypt.
        Return rsaKey.ToXmlString(False)
    End Function

    Function Encrypt(ByVal plainText As String, ByVal publicKey As String) As String
        ' Null or empty text or key yields an empty string instead of an exception.
        If plainText Is Nothing OrElse publicKey Is Nothing OrElse plainText = "" OrElse publicKey = "" Then Return ""
        Dim plain() As Byte
        Try
            rsaProvider.FromXmlString(publicKey)
            plain = uEncode.GetBytes(plainText)
            Encrypt = Convert.ToBase64String(rsaProvider.Encrypt(plain, False))
        Catch ex As Exception
            Dim MethodName As String = System.Reflection.MethodBase.GetCurrentMethod.Name
            Throw New System.Exception(Strings.ErrorIn & MethodName & " " & Strings.TTEncrypt & vbNewLine & _
                Strings.ErrorDetails & vbNewLine & "publicKey = " & publicKey.ToString & vbNewLine & Logger.FixIt.ErrorDetails(ex))
        End Try
        rsaProvider.Clear()
        ' Swapping in a fresh provider means the next call does not start from the key imported
        ' here.
        rsaProvider = New RSACryptoServiceProvider
    End Function

    Function Decrypt(ByVal cipherText As String, ByVal pairXmlKey As String) As String
        Dim cipher() As Byte
        Dim plain() As Byte
        Dim uniCodeEncoding As New UnicodeEncoding
        Try
            rsaProvider.FromXmlString(pairXmlKey)
            cipher = Convert.FromBase64String(cipherText)
            plain = rsaProvider.Decrypt(cipher, False)
            Decrypt = uniCodeEncoding.GetString(plain)
        Catch ex As Exception
            MsgBox(ex.Message)
            Decrypt = ""
        Finally
            rsaProvider.Clear()
            rsaProvider = New RSACryptoServiceProvider
        End Try
    End Function

    Public Function Encrypt64(ByVal What As String) As String
        Dim plainBytes() As Byte
        Dim subPlainBytes As Byte()
        Try
            ' Once derived, publicKey stays cached; a later change to keyPair has no effect here
            ' until publicKey is set back to Nothing.
            If publicKey Is Nothing Then publicKey = GetPublicKey(keyPair)
            rsaProvider.FromXmlString(publicKey)

            Dim plainCipher As New ArrayList

            For Each subPlainBytes In GetSubBytes(uEncode.GetBytes(What), rsaProvider.ExportParameters(False))
                plainCipher.AddRange(rsaProvider.Encrypt(subPlainBytes, False))
            Next

            Encrypt64 = Convert.ToBase64String(DirectCast(plainCipher.ToArray(GetType(Byte)), Byte()))
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Protected Function GetSubBytes(ByVal data() As Byte, ByVal Params As RSAParameters, Optional ByVal Decrypt As Boolean = False) As ArrayList
        ' A PKCS#1 v1.5 block holds at most the modulus length minus 11 plaintext bytes, while
        ' ciphertext splits at the full modulus length. With a 1024-bit key, 100 characters become
        ' 200 UTF-16 bytes, split into 117 and 83, producing two 128-byte blocks; Decrypt64 splits
        ' those 256 bytes back into 128 and 128.
        Dim maxSize As Integer = Params.Modulus.Length - 11
        If Decrypt Then maxSize = Params.Modulus.Length
        Dim result As New ArrayList
        Dim cur As New ArrayList
        Dim i As Integer = 0

        For Each b As Byte In data
            cur.Add(b)
            i += 1
            If i = maxSize Then
                result.Add(cur.ToArray(GetType(Byte)))
                cur.Clear()
                i = 0
            End If
        Next

        ' The remainder is added even when empty, for example after an exact multiple of maxSize;
        ' Decrypt64 skips such empty chunks.
        result.Add(cur.ToArray(GetType(Byte)))
        Return result

    End Function

    Public Function Decrypt64(ByVal What As String) As String
        If What Is Nothing OrElse What = "" Then Return ""
        If rsaProvider Is Nothing Then Throw New InvalidOperationException("You must setup the protecter first before you call this method.")

        Dim subPlainBytes As Byte()
        Try
            rsaProvider.FromXmlString(keyPair)

            Dim plainCipher As New ArrayList

            ' ExportParameters(True) needs the private key, so keyPair must hold a full pair.
            For Each subPlainBytes In GetSubBytes(Convert.FromBase64String(What), rsaProvider.ExportParameters(True), True)

                If subPlainBytes.Length <> 0 Then
                    plainCipher.AddRange(rsaProvider.Decrypt(subPlainBytes, False))
                End If
            Next

            Decrypt64 = uEncode.GetString(DirectCast(plainCipher.ToArray(GetType(Byte)), Byte()))
        Catch ex As Exception
            Dim MethodName As String = System.Reflection.MethodBase.GetCurrentMethod.Name
            Throw New System.Exception(Strings.ErrorIn & MethodName & " " & Strings.TTDecrypt64 & vbNewLine & _
                        Strings.ErrorDetails & Logger.FixIt.ErrorDetails(ex))
        End Try
    End Function

End Class
End Namespace
