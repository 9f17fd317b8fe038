Imports System.IO
Imports System.Management
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Text

Namespace XML

#Region "Deserialization"

    ''' <summary>Десериализация объектов</summary>
    Public Class Deserialize

        ''' <summary>Десериализация XML файла</summary>
        Public Shared Function XmlFile(ByVal path As String, ByVal type As System.Type, ByVal defaultNamespace As String) As Object
            Dim reader As StreamReader = Nothing
            Try
                ' A Nothing defaultNamespace means the serializer uses no default namespace. The
                ' overloads below pass Nothing for this argument.
                Dim serializer As New XmlSerializer(type, defaultNamespace)
                ' StreamReader detects the file's encoding from a byte order mark and otherwise
                ' reads it as UTF-8.
                reader = New StreamReader(path)
                Return serializer.Deserialize(reader)
            Catch ex As Exception
                Dim inner As Exception = ex
                While inner IsNot Nothing
                    inner = inner.InnerException
                End While
                ' A bare Throw rethrows the original exception with its stack trace intact, so
                ' callers see the real deserialization error.
                Throw
            Finally
                ' The Finally block closes the reader on both success and failure. The reader is
                ' still Nothing if its constructor threw, which is why the check is needed.
                If reader IsNot Nothing Then
                    reader.Close()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Convenience overload that passes Nothing as the default namespace.
        ''' </summary>
        Public Shared Function XmlFile(ByVal path As String, ByVal type As System.Type) As Object
            Return XmlFile(path, type, Nothing)
        End Function

        ''' <summary>Десериализация XML строки</summary>
        Public Shared Function XmlString(ByVal xml As String, ByVal type As System.Type, ByVal defaultNamespace As String) As Object
            Dim reader As StringReader = Nothing
            Try
                Dim serializer As New XmlSerializer(type, defaultNamespace)
                ' StringReader reads the text as given, so no encoding detection is involved,
                ' unlike the file overload.
                reader = New StringReader(xml)
                Return serializer.Deserialize(reader)
            Catch ex As Exception
                Dim inner As Exception = ex
                While inner IsNot Nothing
                    inner = inner.InnerException
                End While
                Throw
            Finally
                If reader IsNot Nothing Then
                    reader.Close()
                End If
            End Try
        End Function

        Public Shared Function XmlString(ByVal xml As String, ByVal type As System.Type) As Object
            Return XmlString(xml, type, Nothing)
        End Function

        ''' <summary>Десериализация файла заданным форматтером</summary>
        Public Shared Function CustomFile(ByVal path As String, ByVal formatter As IFormatter) As Object
            ' This method has no Catch block, so exceptions from opening or deserializing
            ' propagate unchanged to the caller. The Finally block still closes the file.
            Dim stream As FileStream = Nothing
            Try
                stream = File.OpenRead(path)
                ' The formatter reads the object graph starting at the stream's current position,
                ' which is the beginning of the file.
                Return formatter.Deserialize(stream)
            Finally
                If stream IsNot Nothing Then
                    stream.Close()
                End If
            End Try
        End Function

        ''' <summary>Десериализация массива байт заданным форматтером</summary>
        Public Shared Function CustomArray(ByVal buffer() As Byte, ByVal formatter As IFormatter) As Object
            Dim stream As MemoryStream = Nothing
            Try
                ' The formatter deserializes from the start of the buffer, and the stream is
                ' closed afterwards whatever the outcome.
                stream = New MemoryStream(buffer)
                Return formatter.Deserialize(stream)
            Finally
                If stream IsNot Nothing Then
                    stream.Close()
                End If
            End Try
        End Function

        Public Shared Function CustomString(ByVal text As String, ByVal formatter As IFormatter) As Object
            ' Encoding.Default converts the text to bytes in the system's default code page.
            ' Characters that code page cannot represent are replaced before the formatter sees
            ' them.
            Return CustomArray(Encoding.Default.GetBytes(text), formatter)
        End Function

        ''' <summary>
        ''' Each helper creates a new formatter on every call and delegates the stream handling to
        ''' CustomArray or CustomFile.
        ''' </summary>
        Public Shared Function SoapArray(ByVal buffer() As Byte) As Object
            Return CustomArray(buffer, New SoapFormatter())
        End Function

        Public Shared Function SoapFile(ByVal path As String) As Object
            Return CustomFile(path, New SoapFormatter())
        End Function

        Public Shared Function SoapString(ByVal soap As String) As Object
            Return CustomString(soap, New SoapFormatter())
        End Function

        Public Shared Function BinaryArray(ByVal buffer() As Byte) As Object
            Return CustomArray(buffer, New BinaryFormatter())
        End Function

        Public Shared Function BinaryFile(ByVal path As String) As Object
            Return CustomFile(path, New BinaryFormatter())
        End Function

    End Class

#End Region

End Namespace
