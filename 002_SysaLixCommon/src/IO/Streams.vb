' Reads a whole text file into a StringBuilder, writes a StringBuilder back over a file, and does
' find-and-replace on a file by chaining the two. Each operation has two overloads. One takes a
' ready Encoding. The other builds one from an Encode and a CodePage value through
' Converter.GetEncodingIs and stores it on the shared encodingConverter field, SOURCE_ENCODING for
' reading and TARGET_ENCODING for writing. Failures inside the Try blocks are rethrown as a plain
' Exception whose message lists the arguments and appends FixIt.ErrorDetails for the inner error.
Imports System
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text

Imports SysaLix.Common.Coding
Imports SysaLix.Common.Logger


Namespace IO

  Public Class Streams

    ''' <summary>
    ''' One converter per Streams instance. The Encode/CodePage overloads overwrite its
    ''' SOURCE_ENCODING or TARGET_ENCODING on every call, so calls on the same instance from several
    ''' threads share that state.
    ''' </summary>
    Dim encodingConverter As New SysaLix.Common.Coding.Converter

    Sub New()

    End Sub


    ''' <summary>
    ''' Returns Nothing, without throwing, when the file does not exist. Otherwise it returns the
    ''' whole file content decoded with the encoding built from encoding and codePage.
    ''' </summary>
    Public Function FileToStrBuilder(ByVal fileName As String, _
                                     ByVal encoding As SysaLix.Common.Coding.Encode, _
                                     ByVal codePage As SysaLix.Common.Coding.CodePage) As System.Text.StringBuilder
      If Not System.IO.File.Exists(fileName) Then Return Nothing
      Dim strBuilder As New System.Text.StringBuilder
      Dim _reader As System.IO.StreamReader = Nothing
      Try
        encodingConverter.SOURCE_ENCODING = SysaLix.Common.Coding.Converter.GetEncodingIs(encoding, codePage)

        ' Byte-order-mark detection is off, so a BOM in the file cannot switch the reader to a
        ' different encoding than the one requested.
        _reader = New System.IO.StreamReader(fileName, encodingConverter.SOURCE_ENCODING, detectEncodingFromByteOrderMarks:=False)
        strBuilder = New System.Text.StringBuilder(_reader.ReadToEnd)
        _reader.Close()
        Return strBuilder

      Catch ex As Exception
        ' Only failures raised inside the Try reach here. The original exception is not kept as
        ' InnerException; its details survive only as text through ErrorDetails.
        Throw New Exception("Error in Stream.FileToStrBuilder" & vbCrLf & _
                            "details: " & vbCrLf & _
                            "fileName = " & fileName.ToString & vbCrLf & _
                            "encoding = " & encoding.ToString & vbCrLf & _
                            "codePage = " & codePage.ToString & vbCrLf & vbCrLf & _
                            SysaLix.Common.Logger.FixIt.ErrorDetails(ex))

      Finally
        If _reader IsNot Nothing Then _reader.Close()
        _reader = Nothing
      End Try

    End Function


    ''' <summary>
    ''' Uses the StreamReader constructor that detects byte order marks by default, so a BOM in the
    ''' file can override the given encoding. A missing file returns Nothing.
    ''' </summary>
    Public Function FileToStrBuilder(ByVal fileName As String, _
                                     ByVal encoding As System.Text.Encoding) As System.Text.StringBuilder
      If Not System.IO.File.Exists(fileName) Then Return Nothing
      Dim strBuilder As New System.Text.StringBuilder
      Dim _reader As System.IO.StreamReader = Nothing
      Try
        _reader = New System.IO.StreamReader(fileName, encoding)
        strBuilder = New System.Text.StringBuilder(_reader.ReadToEnd)
        _reader.Close()
        Return strBuilder

      Catch ex As Exception
        Throw New Exception("Error in Stream.FileToStrBuilder" & vbCrLf & _
                           "details: " & vbCrLf & _
                           "fileName = " & fileName.ToString & vbCrLf & _
                           "encoding = " & encoding.ToString & vbCrLf & _
                           SysaLix.Common.Logger.FixIt.ErrorDetails(ex))

      Finally
        If _reader IsNot Nothing Then _reader.Close()
        _reader = Nothing
      End Try

    End Function


    ''' <summary>
    ''' Silently returns without touching the file when any argument is Nothing, the file is missing
    ''' or search is empty. An empty replace is allowed and deletes matches, e.g. "a-b-a" with
    ''' search "a" and replace "" becomes "-b-". The whole file is held in memory, and the same
    ''' Encode/CodePage pair is used to read and write.
    ''' </summary>
    Public Sub ReplaceInFile(ByVal fileName As String, _
                             ByVal search As String, _
                             ByVal replace As String, _
                             ByVal encoding As SysaLix.Common.Coding.Encode, _
                             ByVal codePage As SysaLix.Common.Coding.CodePage)
      If fileName Is Nothing Then Exit Sub
      If search Is Nothing Then Exit Sub
      If replace Is Nothing Then Exit Sub
      If Not System.IO.File.Exists(fileName) Then Exit Sub
      If search = String.Empty Then Exit Sub

      Try
        Dim sb As New System.Text.StringBuilder
        sb = FileToStrBuilder(fileName, encoding, codePage)
        ' StringBuilder.Replace is ordinal and case-sensitive and replaces every occurrence. The
        ' result overwrites the original file.
        StringBuilderToFile(sb.Replace(search, replace), fileName, encoding, codePage)

        sb = Nothing

      Catch ex As Exception
        Throw New Exception("Error in Streams.ReplaceInFile " & vbCrLf & _
                            "details :" & vbCrLf & _
                            "fileName = " & fileName.ToString & vbCrLf & _
                            "search = " & search.ToString & vbCrLf & _
                            "replace = " & replace.ToString & vbCrLf & _
                            SysaLix.Common.Logger.FixIt.ErrorDetails(ex))

      End Try

    End Sub


    ''' <summary>
    ''' Same as the overload above, but the caller's Encoding is used for both reading and writing.
    ''' </summary>
    Public Sub ReplaceInFile(ByVal fileName As String, _
                             ByVal search As String, _
                             ByVal replace As String, _
                             ByVal encoding As System.Text.Encoding)
      If fileName Is Nothing Then Exit Sub
      If search Is Nothing Then Exit Sub
      If replace Is Nothing Then Exit Sub
      If Not System.IO.File.Exists(fileName) Then Exit Sub
      If search = String.Empty Then Exit Sub

      Try
        Dim sb As New System.Text.StringBuilder
        sb = FileToStrBuilder(fileName, encoding)
        StringBuilderToFile(sb.Replace(search, replace), fileName, encoding)

        sb = Nothing

      Catch ex As Exception
        Throw New Exception("Error in Streams.ReplaceInFile " & vbCrLf & _
                            "details :" & vbCrLf & _
                            "fileName = " & fileName.ToString & vbCrLf & _
                            "search = " & search.ToString & vbCrLf & _
                            "replace = " & replace.ToString & vbCrLf & _
                            SysaLix.Common.Logger.FixIt.ErrorDetails(ex))

      End Try

    End Sub


    ''' <summary>
    ''' Creates or overwrites fileName with the builder's text. The validation throw happens before
    ''' the Try, so it carries no ErrorDetails; ?. keeps the message from failing when strBuilder is
    ''' Nothing.
    ''' </summary>
    Public Sub StringBuilderToFile(ByVal strBuilder As System.Text.StringBuilder, _
                                   ByVal fileName As String, _
                                   ByVal encoding As SysaLix.Common.Coding.Encode, _
                                   ByVal codePage As SysaLix.Common.Coding.CodePage)
      Dim sw As System.IO.StreamWriter = Nothing

      If strBuilder Is Nothing OrElse fileName Is Nothing OrElse fileName = String.Empty Then
        Throw New Exception("Error in Streams.StringBuilderToFile" & vbCrLf & _
                            "details :" & vbCrLf & _
                            "strBuilder = " & strBuilder?.ToString & vbCrLf & _
                            "fileName  = " & fileName & vbCrLf & _
                            "encoding  = " & encoding.ToString & vbCrLf & _
                            "codePage  = " & codePage.ToString)
      End If

      Try
        ' Sets TARGET_ENCODING on the shared converter; the writer below uses the same value.
        encodingConverter.TARGET_ENCODING = SysaLix.Common.Coding.Converter.GetEncodingIs(encoding, codePage)

        Dim decoded As New System.Text.StringBuilder(encodingConverter.ConvertTextEncoding(strBuilder.ToString))

        ' False means overwrite rather than append. If the chosen encoding has a preamble,
        ' StreamWriter writes it at the start of the file.
        sw = New System.IO.StreamWriter(fileName, False, encodingConverter.TARGET_ENCODING)
        sw.Write(strBuilder)

      Catch ex As Exception
        Throw New Exception("Error in Streams.StringBuilderToFile" & vbCrLf & _
                            "details :" & vbCrLf & _
                            "strBuilder = " & strBuilder.ToString & vbCrLf & _
                            "fileName  = " & fileName.ToString & vbCrLf & _
                            "encoding  = " & encoding.ToString & vbCrLf & _
                            "codePage  = " & codePage.ToString & vbCrLf & _
                            SysaLix.Common.Logger.FixIt.ErrorDetails(ex))

      Finally
        ' Runs on success and on failure alike. Flush pushes buffered text to disk before Close
        ' releases the file handle.
        If sw IsNot Nothing Then
          sw.Flush()
          sw.Close()
        End If
        sw = Nothing

      End Try

    End Sub


    ''' <summary>
    ''' Same as the Encode/CodePage overload, but it writes with the caller's Encoding and does not
    ''' change TARGET_ENCODING.
    ''' </summary>
    Public Sub StringBuilderToFile(ByVal strBuilder As System.Text.StringBuilder, _
                                   ByVal fileName As String, _
                                   ByVal encoding As System.Text.Encoding)
      Dim sw As System.IO.StreamWriter = Nothing

      ' Here encoding may also be Nothing, hence encoding?.ToString in the message.
      If strBuilder Is Nothing OrElse fileName Is Nothing OrElse fileName = String.Empty Then
        Throw New Exception("Error in Streams.StringBuilderToFile" & vbCrLf & _
                            "details :" & vbCrLf & _
                            "strBuilder = " & strBuilder?.ToString & vbCrLf & _
                            "fileName  = " & fileName & vbCrLf & _
                            "encoding  = " & encoding?.ToString)
      End If

      Try
        Dim decoded As New System.Text.StringBuilder(encodingConverter.ConvertTextEncoding(strBuilder.ToString))
        sw = New System.IO.StreamWriter(fileName, False, encoding)
        sw.Write(strBuilder)

      Catch ex As Exception
        Throw New Exception("Error in Streams.StringBuilderToFile" & vbCrLf & _
                            "details :" & vbCrLf & _
                            "strBuilder = " & strBuilder.ToString & vbCrLf & _
                            "fileName  = " & fileName.ToString & vbCrLf & _
                            "encoding  = " & encoding.ToString & vbCrLf & vbCrLf & _
                            SysaLix.Common.Logger.FixIt.ErrorDetails(ex))
      Finally
        If sw IsNot Nothing Then
          sw.Flush()
          sw.Close()
        End If

      End Try

    End Sub


  End Class


End Namespace
