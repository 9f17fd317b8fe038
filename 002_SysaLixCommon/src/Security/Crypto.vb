' Produces string digests of text, always over its UTF-16 little-endian bytes: a lowercase hex
' MD5, salted SHA-256 values for storing and checking secrets, and unsalted SHA-1 and SHA-512 in
' base64. HashOneWay and CompareHash share one layout, a 16-byte random salt followed by the
' 32-byte hash, base64 encoded, so they must agree on salt size and text encoding. The salt comes
' from one shared random generator used under a lock. CreateHash and GetHashSha512 are instance
' methods reading the uEncode field, so they need a Crypto object.
Imports SysaLix.Common.Logger
Imports System.IO
Imports system.Security.Cryptography
Imports System.Text

Namespace Security
Public Class Crypto

    ''' <summary>
    ''' Salt length in bytes; changing it makes every value already produced by HashOneWay fail in
    ''' CompareHash.
    ''' </summary>
    Private Const HASH_SALT_SIZE As Integer = 16

    ''' <summary>
    ''' Returns 32 lowercase hex characters, or an empty string for Nothing or empty input. Because
    ''' the text is hashed as UTF-16, "ab" becomes the 4 bytes 61 00 62 00, so results differ from
    ''' MD5 over UTF-8 text.
    ''' </summary>
    Public Shared Function MD5(ByVal input As String) As String
        ' Performs a MD5 hash on the provided string
        Dim uEncode As New UnicodeEncoding()
        If input Is Nothing OrElse input = "" Then
            Return ""
        End If

        Try
            ' Step 1, calculate MD5 hash from input
            Dim md5Hasher As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Dim retval As String = ""

            Dim bytesToHash() As Byte = uEncode.GetBytes(input)
            Dim hash() As Byte = md5Hasher.ComputeHash(bytesToHash)

            ' Step 2, convert byte array to hex string
            For Each b As Byte In hash
                ' The x2 format gives two zero-padded lowercase digits per byte, e.g. 10 becomes
                ' 0a.
                retval += b.ToString("x2")
            Next
            Return retval
        Catch ex As Exception
            Throw New Exception("Ошибка в Crypto.MD5 (Получить hash MD5 от строки)" & vbNewLine & _
    "данные в момент ошибки" & vbNewLine & "input( Входная строка ) = " & _
    input.ToString _
     & vbNewLine & FixIt.ErrorDetails(ex))
        End Try
    End Function

    ''' <summary>
    ''' One way hash
    ''' </summary>
    ''' <remarks>
    '''   – Generates cryptographically strong random data for the salt
    '''   – Concatenates the salt and the clear text
    '''   – SHA256 hashes the result
    '''   – Returns the salt followed by the hash in base64
    ''' </remarks>
    Public Shared Function HashOneWay(ByVal input As String) As String
        Dim saltValue(HASH_SALT_SIZE - 1) As Byte
        ' Two bytes per UTF-16 code unit; a Nothing input makes GetBytes throw here, before the
        ' Try.
        Dim clearValue() As Byte = Encoding.Unicode.GetBytes(input)
        Dim temp1 As Byte() = Nothing
        Dim temp2 As Byte() = Nothing
        Dim hashValue() As Byte = Nothing

        Try
            ' _rng is shared by all callers, so access to it is serialised.
            SyncLock _rng
                _rng.GetBytes(saltValue)
            End SyncLock

            ' Salt first, then text: for "abc" this buffer is 16 + 6 = 22 bytes.
            ReDim temp1(saltValue.Length + clearValue.Length - 1)
            Buffer.BlockCopy(saltValue, 0, temp1, 0, saltValue.Length)
            Buffer.BlockCopy(clearValue, 0, temp1, saltValue.Length, clearValue.Length)

            Dim sha As SHA256Managed = New SHA256Managed()
            Try
                hashValue = sha.ComputeHash(temp1)
            Finally
                sha.Clear()
            End Try

            ' 16 salt bytes plus 32 hash bytes give 48 bytes, which encode to 64 base64 characters
            ' with no padding.
            ReDim temp2(saltValue.Length + hashValue.Length - 1)
            Buffer.BlockCopy(saltValue, 0, temp2, 0, saltValue.Length)
            Buffer.BlockCopy(hashValue, 0, temp2, saltValue.Length, hashValue.Length)

            Return Convert.ToBase64String(temp2)
        Finally
            ' Zeroes the working buffers on every exit path, including after an exception.
            Array.Clear(saltValue, 0, saltValue.Length)
            Array.Clear(hashValue, 0, hashValue.Length)
            Array.Clear(clearValue, 0, clearValue.Length)
            Array.Clear(temp1, 0, temp1.Length)
        End Try
    End Function

    ''' <summary>
    ''' Splits the stored value into salt and hash, rehashes salt plus clearText exactly as
    ''' HashOneWay does, and returns True only when both hashes have equal length and equal bytes.
    ''' </summary>
    Public Shared Function CompareHash(ByVal clearText As String, ByVal hashedText As String) As Boolean
        Dim saltValue() As Byte = New Byte(HASH_SALT_SIZE - 1) {}
        Dim hashedTextAndSalt() As Byte = {}
        Dim hashValue() As Byte = {}
        Dim tempTextClear() As Byte = {}
        Dim tempTextAndSalt() As Byte = {}
        Dim computedHash() As Byte = {}
        Dim doCompare As Boolean = False

        Try

            ' Malformed base64 raises FormatException here; a decoded value shorter than 16 bytes
            ' fails in the copies below.
            hashedTextAndSalt = Convert.FromBase64String(hashedText)

            'copy salt from hashedText
            Buffer.BlockCopy(hashedTextAndSalt, 0, saltValue, 0, HASH_SALT_SIZE)

            'copy hash from hashedText
            ReDim hashValue(hashedTextAndSalt.Length - HASH_SALT_SIZE - 1)
            ' Everything after the salt is taken as the stored hash, 32 bytes for values from
            ' HashOneWay.
            Buffer.BlockCopy(hashedTextAndSalt, saltValue.Length, hashValue, _
                             0, hashedTextAndSalt.Length - saltValue.Length)

            'prepare text from clear text and append it to salt.
            ReDim tempTextAndSalt(saltValue.Length + (clearText.Length * 2) - 1)
            ' The buffer was sized as clearText.Length * 2, which matches this UTF-16 byte count.
            tempTextClear = Encoding.Unicode.GetBytes(clearText)
            Buffer.BlockCopy(saltValue, 0, tempTextAndSalt, 0, saltValue.Length)
            Buffer.BlockCopy(tempTextClear, 0, tempTextAndSalt, saltValue.Length, _
                             tempTextClear.Length)

            Dim sha As SHA256Managed = New SHA256Managed()
            Try
                computedHash = sha.ComputeHash(tempTextAndSalt)
            Finally
                sha.Clear()
            End Try

            If computedHash.Length <> hashValue.Length Then
                doCompare = False
            Else
                doCompare = False

                ' doCompare turns True on each matching byte and the loop exits on the first
                ' difference, so it ends True only when all bytes match.
                For i As Integer = 0 To computedHash.Length - 1
                    If computedHash(i) <> hashValue(i) Then
                        doCompare = False
                        Exit For
                    Else
                        doCompare = True
                    End If
                Next
            End If

            Return doCompare


        Finally
            Array.Clear(saltValue, 0, saltValue.Length)
            Array.Clear(hashedTextAndSalt, 0, hashedTextAndSalt.Length)
            Array.Clear(hashValue, 0, hashValue.Length)
            Array.Clear(tempTextClear, 0, tempTextClear.Length)
            Array.Clear(tempTextAndSalt, 0, tempTextAndSalt.Length)
            Array.Clear(computedHash, 0, computedHash.Length)
        End Try
    End Function

    ''' <summary>
    ''' Created once for the type and used only by HashOneWay, inside SyncLock.
    ''' </summary>
    Private Shared _rng As New System.Security.Cryptography.RNGCryptoServiceProvider()

    ''' <summary>
    ''' Read by CreateHash and GetHashSha512; MD5 creates its own encoder.
    ''' </summary>
    Dim uEncode As New UnicodeEncoding()


    ' <summary>
    ' Возвращает hash SHA1 base64 виде
    ' </summary>
    ' <param name="source">to encode</param>
    ' <returns>base64 encoded source</returns>
    Public Function CreateHash(ByVal source As String) As String
        ' Nothing or empty input returns an empty string rather than a digest.
        If source Is Nothing OrElse source = "" Then
            Return ""
        End If
        Try


            Dim bytesToHash() As Byte = uEncode.GetBytes(source)
            Dim sha As New SHA1CryptoServiceProvider
            ' SHA-1 yields 20 bytes, which encode to 28 base64 characters ending in one '='.
            Dim hashedValue As String = Convert.ToBase64String(sha.ComputeHash(bytesToHash))
            Return hashedValue
        Catch ex As Exception
            Dim mName As String = Reflection.MethodBase.GetCurrentMethod().Name
            ' Inside this namespace Strings resolves to Security.Strings, which supplies the
            ' prefix, method description and details label.
            Throw New Exception(Strings.ErrorIn & mName & " " & Strings.TTCreateHash & vbNewLine & _
                   Strings.ErrorDetails & "source( Исходная строка ) = " & _
                   source.ToString _
                    & vbNewLine & FixIt.ErrorDetails(ex))
        End Try
    End Function

    ' <summary>
    ' Возвращает hash Sha512 в base64 виде
    ' </summary>
    ' <param name="plainText">to encode</param>
    ' <returns>base64 encoded plainText</returns>
    Public Function GetHashSha512(ByVal plainText As String) As String
        If plainText Is Nothing OrElse plainText = "" Then
            Return ""
        End If
        Try
            Dim txtToHash As Byte() = uEncode.GetBytes(plainText)
            Dim sha512 As New SHA512Managed()
            ' SHA-512 yields 64 bytes, encoded as 88 base64 characters ending in two '='.
            Dim hash As Byte() = sha512.ComputeHash(txtToHash)
            Dim hashedText As String = Convert.ToBase64String(hash)
            Return hashedText
        Catch ex As Exception
            Dim mName As String = Reflection.MethodBase.GetCurrentMethod().Name
            Throw New Exception(Strings.ErrorIn & mName & " " & Strings.TTGetHashSha512 & vbNewLine & _
               Strings.ErrorDetails & "plainText( Description_missing ) = " & _
               plainText.ToString _
                & vbNewLine & FixIt.ErrorDetails(ex))
        End Try
    End Function
End Class
End Namespace
