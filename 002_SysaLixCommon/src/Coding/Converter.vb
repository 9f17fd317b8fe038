' Converts text and files between character encodings. An instance holds a source and target
' Encoding pair. The multi-argument ConvertTextEncoding overloads store their encodings in that
' pair and then call the one-argument overload, which passes the pair to ConvertEncoding, so each
' such call leaves the instance set to its last pair. The shared helpers use no instance state:
' TextConverter converts bytes between two code pages, FileEncodeDecode reads a file through
' Streams and writes it with other settings, and GetEncodingIs with MyCodePageIs maps Encode and
' CodePage values to Encoding objects.
Imports System.Text
Imports SysaLix.Common.IO
Imports SysaLix.Common.Logger

Namespace Coding
Public Class Converter


#Region "Private Object"
    ''' <summary>
    ''' Backing field for SOURCE_ENCODING; set by the constructors and overwritten by each
    ''' multi-argument ConvertTextEncoding call.
    ''' </summary>
    Private em_source_encoding As System.Text.Encoding
    ''' <summary>
    ''' Backing field for TARGET_ENCODING, set at the same points as the source field.
    ''' </summary>
    Private em_target_encoding As System.Text.Encoding
#End Region

#Region "Construktor"
    ''' <summary>
    ''' Both ends start as Encoding.Default, so ConvertTextEncoding(text) on a fresh instance
    ''' converts between one and the same encoding.
    ''' </summary>
    Public Sub New()
        SOURCE_ENCODING = System.Text.Encoding.Default
        TARGET_ENCODING = System.Text.Encoding.Default
    End Sub

    ''' <summary>
    ''' The arguments are stored as given with no null check; a Nothing encoding only surfaces
    ''' later, when ConvertEncoding calls GetBytes on it.
    ''' </summary>
    Public Sub New(ByVal SourceEncoding As System.Text.Encoding, ByVal TargetEncoding As System.Text.Encoding)
        SOURCE_ENCODING = SourceEncoding
        TARGET_ENCODING = TargetEncoding
    End Sub
#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Кодировка исходной строки
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SOURCE_ENCODING() As System.Text.Encoding
        Get
            Return em_source_encoding
        End Get
        Set(ByVal Value As System.Text.Encoding)
            em_source_encoding = Value
        End Set
    End Property

    ''' <summary>
    ''' Кодировка приемной строки
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TARGET_ENCODING() As System.Text.Encoding
        Get
            Return em_target_encoding
        End Get
        Set(ByVal Value As System.Text.Encoding)
            em_target_encoding = Value
        End Set
    End Property

#End Region

#Region "Conversion Method"

    ''' <summary>
    ''' Преобразование строки
    ''' </summary>
    ''' <param name="str"></param>
    ''' <param name="FromEncoding"></param>
    ''' <param name="ToEncoding"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConvertEncoding(ByVal str As String, ByVal FromEncoding As System.Text.Encoding, ByVal ToEncoding As System.Text.Encoding) As String
        Try
            ' The string is encoded with FromEncoding first; characters that FromEncoding cannot
            ' represent are handled by that encoding's fallback before any conversion happens.
            Dim fromBytes As Byte() = FromEncoding.GetBytes(str)
            ' Encoding.Convert decodes the bytes with FromEncoding and re-encodes them with
            ' ToEncoding, giving ToEncoding bytes for the same text.
            Dim toBytes As Byte() = System.Text.Encoding.Convert(FromEncoding, ToEncoding, fromBytes)

            ' The array is sized by GetCharCount so GetChars fills it exactly; VB array bounds
            ' name the last index, hence the minus one. For example, three decoded characters give
            ' New Char(2), and an empty input gives New Char(-1), an empty array.
            Dim toChars As Char() = New Char(ToEncoding.GetCharCount(toBytes, 0, toBytes.Length) - 1) {}
            ' The bytes are decoded with the same ToEncoding that produced them. The returned
            ' string therefore holds the input text wherever both encodings support a character;
            ' elsewhere it holds whatever the fallbacks produced.
            ToEncoding.GetChars(toBytes, 0, toBytes.Length, toChars, 0)

            Return New String(toChars)
        Catch ex As Exception
            ' Only the message is carried over, so callers see a plain Exception without the
            ' original exception's type or stack trace.
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Public Method"

    ''' <summary>
    ''' Преобразование строки по настройкам объекта
    ''' </summary>
    ''' <param name="TextToConvert"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConvertTextEncoding(ByVal TextToConvert As String) As String

        ' Uses whatever pair the properties hold now, whether set by a constructor or by an
        ' earlier overload call.
        Return ConvertEncoding(TextToConvert, SOURCE_ENCODING, TARGET_ENCODING)


    End Function

    ''' <summary>
    ''' Преобразование строки по указанным настройкам
    ''' </summary>
    ''' <param name="TextToConvert">текст для преобразования</param>
    ''' <param name="SourceEncoding">из какой кодировки</param>
    ''' <param name="TargetEncoding">в какую кодировку</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConvertTextEncoding(ByVal TextToConvert As String, ByVal SourceEncoding As System.Text.Encoding, ByVal TargetEncoding As System.Text.Encoding) As String
        ' This overwrites instance state, so later calls to the one-argument overload keep using
        ' this pair.
        SOURCE_ENCODING = SourceEncoding
        TARGET_ENCODING = TargetEncoding

        ' Runs after both properties are assigned, so the delegated call reads the encodings just
        ' passed in.
        Return ConvertTextEncoding(TextToConvert)

    End Function

    ''' <summary>
    ''' Преобразование строки по указанным настройкам
    ''' </summary>
    ''' <param name="TextToConvert">текст для преобразования</param>
    ''' <param name="SourceEncoding">из какой кодировки</param>
    ''' <param name="SourceCodePage">из какой кодовой страницы</param>
    ''' <param name="TargetEncoding">в какую кодировку</param>
    ''' <param name="TargetCodePage">в какую кодовую страницу</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConvertTextEncoding(ByVal TextToConvert As String, ByVal SourceEncoding As Encode, ByVal SourceCodePage As CodePage, ByVal TargetEncoding As Encode, ByVal TargetCodePage As CodePage) As String
        ' GET_Encoding has no Case Else, so an Encode value it does not list leaves the property
        ' as Nothing. The conversion then fails inside ConvertEncoding.
        SOURCE_ENCODING = GET_Encoding(SourceEncoding, SourceCodePage)
        TARGET_ENCODING = GET_Encoding(TargetEncoding, TargetCodePage)

        Return ConvertTextEncoding(TextToConvert)

    End Function


#End Region

#Region "Shared Method"

    ''' <summary>
    ''' Получение кодировки по структуре Encode
    ''' </summary>
    ''' <param name="iEncoding"></param>
    ''' <param name="iCodepage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GET_Encoding(ByVal iEncoding As Encode, ByVal iCodepage As CodePage) As System.Text.Encoding
        ' Remains Nothing when iEncoding matches none of the cases below.
        Dim encoding As System.Text.Encoding = Nothing

        Try
            Select Case iEncoding
                Case Encode.DEFAULT 'CODE PAGE для кириллицы для операционных систем Microsoft
                    encoding = System.Text.Encoding.Default
                ' Only the ANSI case reads iCodepage; every other case ignores the code page
                ' argument.
                Case Encode.ANSI
                    encoding = System.Text.Encoding.GetEncoding(iCodepage)
                Case Encode.BIGENDIANUNICODE
                    encoding = System.Text.Encoding.BigEndianUnicode
                Case Encode.UNICODE
                    encoding = System.Text.Encoding.Unicode
                Case Encode.UTF7
                    encoding = System.Text.Encoding.UTF7
                Case Encode.UTF8
                    encoding = System.Text.Encoding.UTF8
            End Select
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return encoding
    End Function

    ''' <summary>
    ''' Строки в байты, байты в строки преоразуем в Byte(), затем преобразуем по новой кодировке, тупо меняем CODE PAGE
    ''' </summary>
    ''' <param name="input">Текст для преобразования</param>
    ''' <param name="srcCodePage">Изначальная кодовая страница</param>
    ''' <param name="tgtCodePage">Требуемая кодировка страница</param>
    ''' <returns></returns>
    ''' <remarks>srcCodePage - кодовая страница преобразуемого текста, tgtCodePage - целевая кодировка</remarks>
    Public Shared Function TextConverter(ByVal input As String, ByVal srcCodePage As CodePage, ByVal tgtCodePage As CodePage) As String
        Dim bytesOfText As Byte()
        Dim srcEncoding As System.Text.Encoding
        Dim tgtEncoding As System.Text.Encoding

        Try
            ' The input is turned into bytes with Encoding.Default, not with srcEncoding. Convert
            ' then reads those bytes as if they were in srcCodePage, so the same bytes are given a
            ' new code page, as the summary says. The result is a true conversion only when
            ' Default and srcCodePage agree.
            bytesOfText = System.Text.Encoding.Default.GetBytes(input)

            srcEncoding = System.Text.Encoding.GetEncoding(srcCodePage)
            tgtEncoding = System.Text.Encoding.GetEncoding(tgtCodePage)

            ' Encoding.Convert decodes with the source page and re-encodes with the target page.
            ' Characters missing from the target page are handled by its fallback.
            bytesOfText = System.Text.Encoding.Convert(srcEncoding, tgtEncoding, bytesOfText)

            Return SysaLix.Common.Helper.Strings.BytesToString(bytesOfText, False)
        Catch ex As Exception
            ' The rethrown message lists each argument value, followed by the details that
            ' FixIt.ErrorDetails gives for the original exception.
            Throw New Exception("Ошибка в FormX.Covert (Преобразовать строку с исходной кодировкой в строку с требуемой кодировкой)" & vbCrLf & _
            "данные в момент ошибки" & vbCrLf & _
            "input( Входная строка ) = " & input.ToString & vbCrLf & _
            "srcCodePage( Исходнвя кодовая страница ) = " & srcCodePage.ToString & vbCrLf & _
            "tgtCodePage( В какую кодовую страницу надо преобразовать ) = " & tgtCodePage.ToString & vbCrLf & vbCrLf & vbCrLf & _
            SysaLix.Common.Logger.FixIt.ErrorDetails(ex))
        End Try
    End Function

    ''' <summary>
    ''' Исходный файл конвертируем в выходной с заданными параметрами перекодирования
    ''' </summary>
    ''' <param name="sourceFile">Полный путь исходного файла</param>
    ''' <param name="destFile">Полный путь конвертированного файла</param>
    ''' <param name="sourceEncode">Кодировка исходного файла</param>
    ''' <param name="sourceCodePage">Кодовая страница исходного файла</param>
    ''' <param name="destEncode">Кодировка для конвертированного файла</param>
    ''' <param name="destCodePage">Кодовая страница для конверитрованного</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FileEncodeDecode(ByVal sourceFile As String, ByVal destFile As String, ByVal sourceEncode As Encode, ByVal sourceCodePage As CodePage, ByVal destEncode As Encode, ByVal destCodePage As CodePage) As String
        Try
            ' This empty StringBuilder is replaced by the one that FileToStrBuilder returns.
            Dim strB As New StringBuilder
            Dim strm As New SysaLix.Common.IO.Streams

            ' The whole file is read into memory with the source settings before anything is
            ' written. The write below then uses only the destination settings.
            strB = strm.FileToStrBuilder(sourceFile, sourceEncode, sourceCodePage)

            strm.StringBuilderToFile(strB, destFile, destEncode, destCodePage)

            ' The decoded text is returned as well, so callers get the file content without
            ' reading the new file back.
            Return strB.ToString
        Catch ex As Exception
            Throw New Exception("Ошибка в Converter.FileEncodeDecode (Исходный файл конвертируем в выходной с заданными параметрами перекодирования)" & vbCrLf & _
            "данные в момент ошибки" & vbCrLf & _
            "sourceFile( Полный путь исходного файла ) = " & sourceFile.ToString & vbCrLf & _
            "destFile( Полный путь конвертированного файла ) = " & destFile.ToString & vbCrLf & _
            "sourceEncode( Кодировка исходного файла ) = " & sourceEncode.ToString & vbCrLf & _
            "sourceCodePage( Кодовая страница исходного файла ) = " & sourceCodePage.ToString & vbCrLf & _
            "destEncode( Кодировка для конвертированного файла ) = " & destEncode.ToString & vbCrLf & _
            "destCodePage( Кодовая страница для конверитрованного ) = " & destCodePage.ToString & vbCrLf & vbCrLf & vbCrLf & _
            SysaLix.Common.Logger.FixIt.ErrorDetails(ex))
        End Try
    End Function

    ''' <summary>
    ''' Получение кодировки по структуре Encode!!
    ''' </summary>
    ''' <param name="encodings"></param>
    ''' <param name="codepage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetEncodingIs(ByVal encodings As Encode, ByVal codepage As CodePage) As System.Text.Encoding

        ' Unlike GET_Encoding, this falls back to Encoding.Default for unlisted Encode values. The
        ' ANSI case also sends the code page through MyCodePageIs first.
        Select Case encodings
            Case Encode.DEFAULT 'CODE PAGE для кириллицы для операционных систем Microsoft
                Return System.Text.Encoding.Default
            Case Encode.ANSI
                ' MyCodePageIs takes a String, so the CodePage argument is converted to that
                ' parameter type before matching. A code page it does not recognise becomes
                ' WESTERN_EUROPEAN_WINDOWS instead of reaching GetEncoding unchanged.
                Return System.Text.Encoding.GetEncoding(MyCodePageIs(codepage))
            Case Encode.BIGENDIANUNICODE
                Return System.Text.Encoding.BigEndianUnicode
            Case Encode.UNICODE
                Return System.Text.Encoding.Unicode
            Case Encode.UTF7
                Return System.Text.Encoding.UTF7
            Case Encode.UTF8
                Return System.Text.Encoding.UTF8
            Case Else
                Return System.Text.Encoding.Default
        End Select

    End Function

    ''' <summary>
    ''' Перевод точки кодовой страницы в значение!!!
    ''' </summary>
    ''' <param name="codpage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function MyCodePageIs(ByVal codpage As String) As CodePage

        ' Cases are tested in order, and each lists the enum member, a numeric literal and a name.
        ' A numeric string such as "1251" fails the earlier cases and matches the literal 1251 in
        ' the CYRILLIC_WINDOWS case.
        Select Case codpage
            Case CodePage.ARABIC, 1256, "ARABIC"
                Return CodePage.ARABIC
            Case CodePage.BALTIC_WINDOWS, 1257, "BALTIC_WINDOWS"
                Return CodePage.BALTIC_WINDOWS
            Case CodePage.CENTRAL_EUROPEAN_DOS, 852, "CENTRAL_EUROPEAN_DOS"
                Return CodePage.CENTRAL_EUROPEAN_DOS
            Case CodePage.CENTRAL_EUROPEAN_ISO, 28592, "CENTRAL_EUROPEAN_ISO"
                Return CodePage.CENTRAL_EUROPEAN_ISO
            Case CodePage.CENTRAL_EUROPEAN_WINDOWS, 1250, "CENTRAL_EUROPEAN_WINDOWS"
                Return CodePage.CENTRAL_EUROPEAN_WINDOWS
            Case CodePage.CHINESE_SIMPLIFIED_GB2312, 936, "CHINESE_SIMPLIFIED_GB2312"
                Return CodePage.CHINESE_SIMPLIFIED_GB2312
            Case CodePage.CHINESE_TRADITIONAL_BIG5, 950, "CHINESE_TRADITIONAL_BIG5"
                Return CodePage.CHINESE_TRADITIONAL_BIG5
            Case CodePage.CYRILLIC_DOS, 866, "CYRILLIC_DOS"
                Return CodePage.CYRILLIC_DOS
            Case CodePage.CYRILLIC_KOI8_R, 20866, "CYRILLIC_KOI8_R"
                Return CodePage.CYRILLIC_KOI8_R
            Case CodePage.CYRILLIC_WINDOWS, 1251, "CYRILLIC_WINDOWS"
                Return CodePage.CYRILLIC_WINDOWS
            Case CodePage.GREEK_WINDOWS, 1253, "GREEK_WINDOWS"
                Return CodePage.GREEK_WINDOWS
            Case CodePage.HEBREW, 1255, "HEBREW"
                Return CodePage.HEBREW
            Case CodePage.JAPANESE_SHIFT_JIS, 932, "JAPANESE_SHIFT_JIS"
                Return CodePage.JAPANESE_SHIFT_JIS
            Case CodePage.KOREAN, 949, "KOREAN"
                Return CodePage.KOREAN
            Case CodePage.KOREAN_ISO, 50225, "KOREAN_ISO"
                Return CodePage.KOREAN_ISO
            Case CodePage.THAI, 874, "THAI"
                Return CodePage.THAI
            Case CodePage.TURKISH_WINDOWS, 1254, "TURKISH_WINDOWS"
                Return CodePage.TURKISH_WINDOWS
            Case CodePage.VIETNAMESE, 1258, "VIETNAMESE"
                Return CodePage.VIETNAMESE
            Case CodePage.WESTERN_EUROPEAN_WINDOWS, 1252, "WESTERN_EUROPEAN_WINDOWS"
                Return CodePage.WESTERN_EUROPEAN_WINDOWS
            ' Any value matching no case gets the same result as an explicit
            ' WESTERN_EUROPEAN_WINDOWS, so an unknown page silently becomes that one.
            Case Else
                Return CodePage.WESTERN_EUROPEAN_WINDOWS
        End Select

    End Function

#End Region


End Class
End Namespace
