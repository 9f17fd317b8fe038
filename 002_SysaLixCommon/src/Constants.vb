''' <summary>Общие константы</summary>
Public Module Constants

    ''' <summary>
    ''' Markup-like delimiter strings, used as separators inside longer strings.
    ''' </summary>
    Public Const SeparatorRemarks As String = "</remarks/>"
    Public Const StartFlow As String = "Start"
    Public Const StartSeparator As String = " - Start = "
    Public Const StopFlow As String = "Stop"
    Public Const StartIfFlow As String = "StartIf"
    Public Const WhiteColor As String = "(255,255,255)"
    Public Const SeparatorFlow As String = "|"
    ''' <summary>
    ''' FlowTableHeader is built from this separator. Splitting that header on "&lt;/xls/&gt;"
    ''' yields eleven column names, from "Step" through "Size".
    ''' </summary>
    Public Const ExcelCellSeparator As String = "</xls/>"
    Public Const ExcelCellValueTypeSeparator As String = "<//>"
    Public Const FlowProcessSeparator As String = "</fp/>"
    Public Const MethodDescriptionSeparator As String = "("
    Public Const FlowTableHeader As String = "Step</xls/>Task</xls/>Next Step</xls/>Owner</xls/>Step Type</xls/>Duration (Days)</xls/>Comments</xls/>Hyperlink</xls/>Hyperlink Name</xls/>Connectors Comments</xls/>Size"
    ''' <summary>
    ''' ListSplitter and ListEqual are single characters, so they can be passed directly to
    ''' String.Split as separators.
    ''' </summary>
    Public Const ListSplitter As String = ","
    Public Const ListEqual As String = "="
    ''' <summary>
    ''' The meta tag declares the windows-1251 charset, so any text written between HtmlHeader and
    ''' HtmlFooter must be encoded in that code page for Cyrillic to display correctly. The title is
    ''' the literal "NewTitle". The style block defines the .csharpcode classes used to colour code
    ''' listings.
    ''' </summary>
    Public Const HtmlHeader As String = "<html><head>" & vbCrLf & _
        "<meta http-equiv='Content-Type' content='text/html; charset=windows-1251'><title>NewTitle</title></head><style>.csharpcode, .csharpcode pre{" & vbTab & _
        "font-size: small;" & vbTab & "color: black;" & vbTab & "font-family: Consolas, ""Courier New"", Courier, Monospace;" & vbTab & _
        "background-color: #ffffff;" & vbTab & "/*white-space: pre;*/}.csharpcode pre { margin: 0em; }.csharpcode .rem { color: #008000; }" & _
        ".csharpcode .kwrd { color: #0000ff; }.csharpcode .str { color: #006080; }.csharpcode .op { color: #0000c0; }" & _
        ".csharpcode .preproc { color: #cc6633; }.csharpcode .asp { background-color: #ffff00; }.csharpcode .html { color: #800000; }" & _
        ".csharpcode .attr { color: #ff0000; }.csharpcode .alt {" & vbTab & "background-color: #f4f4f4;" & vbTab & "width: 100%;" & vbTab & _
        "margin: 0em;}.csharpcode .lnum { color: #606060; }</style><body>" & vbCrLf
    ''' <summary>
    ''' Closes the body and html elements that HtmlHeader opens. Concatenating header, content and
    ''' footer gives a complete page.
    ''' </summary>
    Public Const HtmlFooter As String = vbCrLf & "</body></html>"
    ''' <summary>
    ''' Holds Visual Basic source text for a test setup region. It refers to chm, projectPath,
    ''' projectName and other names that must already exist in the code this text is inserted into.
    ''' </summary>
    Public Const SetUp As String = "#Region ""Инициализация теста. Поместите код здесь чтобы инициализировать""" & vbCrLf & _
        "    '' тестируемые объекты для всех методов" & vbCrLf & _
        "    <SetUp()> Public Sub SetUpTest()" & vbCrLf & _
        "        'Инициализация вашего объекта, то то что необходимо тестировать" & vbCrLf & _
        "        chm = New PrinoRex.HtmlHelp.HelpWare(projectPath, projectName, defaultTopic, _" & vbCrLf & _
        "               defaultTopic, title, langId, filter, startPages)" & vbCrLf & _
        "        Console.WriteLine(vbCrLf & ""SetUp() старт начало процедуры, инициализация объекта"")" & vbCrLf & _
        "    End Sub" & vbCrLf & _
        "#End Region"
    ''' <summary>
    ''' Holds the matching teardown region text. It sets chm to Nothing and writes a separator line
    ''' to the console.
    ''' </summary>
    Public Const TearDown As String = "#Region ""TearDown """ & vbCrLf & _
        "    ''' Деинициализация теста. Поместите код здесь чтобы деинициализировать" & vbCrLf & _
        "    ''' тестируемые объекты для всех методов." & vbCrLf & _
        "    <TearDown()> Public Sub TearDownTest()" & vbCrLf & _
        "        chm = Nothing" & vbCrLf & _
        "        Console.WriteLine(""TearDown() завершение процедуры, освобождение ресурсов"" & vbCrLf)" & vbCrLf & _
        "        Console.WriteLine(""-----------------------------------------------------"" & vbCrLf)" & vbCrLf & _
        "    End Sub" & vbCrLf & _
        "#End Region"

    ''' <summary>
    ''' These values start at 0, while Coding.Encode starts at 1, so the two enums cannot be cast to
    ''' each other by number.
    ''' </summary>
    Public Enum EncodingParameter
        EncodingDefault = 0
        EncodingUTF8 = 1
        EncodingUTF7 = 2
        EncodingUnicode = 3
    End Enum

    Public Enum ImageType
        Bitmap = 0
        Jpeg = 1
        Gif = 2
        Tiff = 3
        Png = 4
    End Enum

    ''' <summary>
    ''' Information, Failure, Warning and Errors are powers of two, but ProcessFlow is 9, which
    ''' equals Errors Or Information. A bitwise test such as (value And Errors) &lt;&gt; 0 is
    ''' therefore also true for ProcessFlow.
    ''' </summary>
    Public Enum MessageType
        None = 0
        Information = 1
        Failure = 2
        Warning = 4
        Errors = 8
        ProcessFlow = 9
    End Enum

    ''' <summary>
    ''' Members are listed out of numeric order, and Hidden is 1, not 0. Normal is the default
    ''' value.
    ''' </summary>
    Public Enum WindowStyle
        Hidden = 1
        Maximized = 3
        Minimized = 2
        Normal = 0
    End Enum

End Module
