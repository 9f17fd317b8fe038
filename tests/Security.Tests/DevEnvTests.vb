Imports System.IO
Imports SysaLix.Common.DevEnv
Imports Xunit

Public Class DevEnvTests

    ' A CRLF Visual Basic source: a class with a summary, a Sub and a Function with parameters.
    Private Shared ReadOnly Source As String = String.Join(vbCrLf, {
        "Namespace Tools",
        "  ''' <summary>",
        "  ''' Keeps a total.",
        "  ''' </summary>",
        "  Public Class Calculator",
        "",
        "    ''' <summary>",
        "    ''' Writes the total.",
        "    ''' </summary>",
        "    ''' <param name='fileName'>Target file</param>",
        "    ''' <param name='total'>Value written</param>",
        "    Public Sub Save(ByVal fileName As String, ByVal total As Integer)",
        "      If total > 0 Then",
        "        System.IO.File.WriteAllText(fileName, total.ToString)",
        "      End If",
        "    End Sub",
        "",
        "    ''' <summary>",
        "    ''' Adds two numbers.",
        "    ''' </summary>",
        "    ''' <param name='a'>First</param>",
        "    ''' <param name='b'>Second</param>",
        "    ''' <returns>The sum</returns>",
        "    Public Function Add(ByVal a As Integer, ByVal b As Integer) As Integer",
        "      ' counts up from a",
        "      Dim sum As Integer = a",
        "",
        "      For i As Integer = 1 To b",
        "        sum += 1",
        "      Next",
        "      Return sum + _",
        "        0",
        "    End Function",
        "",
        "  End Class",
        "End Namespace", ""})

    Private Shared Function Selection(procedure As String) As String
        ' Starts at the last "''' <summary>" before the procedure's declaration. Going back 4
        ' characters skips the four spaces that indent class members, so the result begins at the
        ' start of that line.
        Dim start As Integer = Source.LastIndexOf("''' <summary>", Source.IndexOf(procedure)) - 4
        ' Ends just after the CRLF of the declaration line. For "Public Function Add" that gives
        ' the seven comment lines plus "    Public Function Add(...) As Integer" and its line
        ' break.
        Return Source.Substring(start, Source.IndexOf(vbCrLf, Source.IndexOf(procedure)) + 2 - start)
    End Function

    <Fact>
    Public Sub TestStubsAreMadeForEachDocumentedProcedureAndTheMissingOnesFound()
        ' A documented field above Add must not lend Add its summary.
        Dim tests As ArrayList = Helper.GetTestsProcedures(Source.Replace("    ''' <summary>" & vbCrLf & "    ''' Adds",
            "    ''' <summary> Count </summary>" & vbCrLf & "    Public Count As Integer" & vbCrLf & "    ''' <summary>" & vbCrLf & "    ''' Adds"))
        ' SetUp and TearDown always come first, then one stub for each documented procedure in
        ' source order. The documented field Count gets no stub. Option Strict Off lets methodName
        ' be read late-bound.
        Assert.Equal({"SetUp", "TearDown", "Save", "Add"}, tests.ToArray().Select(Function(t) CStr(CObj(t).methodName)).ToArray())
        Dim saveTest As String = CObj(tests(2)).methodTest
        ' The region title is the test name followed by the first line of the procedure's summary.
        Assert.StartsWith("#Region ""SaveTest Writes the total.""" & vbCrLf, saveTest)
        ' The procedure's declaration is repeated as a comment inside its stub.
        Assert.Contains("'     Public Sub Save(ByVal fileName As String, ByVal total As Integer)", saveTest)
        ' The test body is commented out. Its Console.WriteLine marks the start of the test with
        ' the summary text.
        Assert.Contains("'<Test()> Public Sub SaveTest()" & vbCrLf & "'Console.WriteLine(vbTab & ""SaveTest - Начало - Writes the total."")", saveTest)
        ' Each parameter becomes a commented Dim with its declared type, set to Nothing.
        Assert.Contains("'Dim total As Integer = Nothing", saveTest)
        ' The assertion template calls the procedure with its parameter names and compares the
        ' result with a placeholder object.
        Assert.Contains("'Assert.AreEqual(Save(fileName, total), Ваш Объект)", saveTest)
        Assert.EndsWith("'End Sub" & vbCrLf & "#End Region", saveTest)
        ' Add's region carries its own summary, not the "Count" of the field inserted above it.
        Assert.StartsWith("#Region ""AddTest Adds two numbers.""", CStr(CObj(tests(3)).methodTest))
        ' A text of many thousand lines.
        Assert.Equal("x" & vbCrLf, Helper.GetLastSubstring(String.Join(vbCrLf, Enumerable.Repeat("l", 33000)) & vbCrLf & "x", "x"))

        ' This test file already has SaveTest, and a SetUp method under another name.
        Dim testFile As String = "<Test()> Public Sub SaveTest()" & vbCrLf & "End Sub" & vbCrLf &
            "<SetUp()> Public Sub SetUpTest()" & vbCrLf & "End Sub" & vbCrLf
        ' Methods are matched by their attributes and test names. So the SetUp method, though
        ' named SetUpTest, counts as present, while TearDown and AddTest come back as stubs.
        Dim missing As String = Helper.GetMissingTests(testFile, tests)
        Assert.Contains("<TearDown()> Public Sub TearDownTest()", missing)
        Assert.Contains("'<Test()> Public Sub AddTest()", missing)
        Assert.DoesNotContain("SaveTest", missing)
        Assert.DoesNotContain("<SetUp()>", missing)
    End Sub

    <Fact>
    Public Sub DeclarationsParametersAndCommentsAreRead()
        Dim lines() As String = {"    Public Function Add(ByVal a As Integer) As Integer", "  Public Property Count() As Integer",
            " Public Enum Colors As Byte", "      Dim sum As Integer = a", "  Public Class Calculator", "Namespace Tools"}
        Dim names() As String = {"Add", "Count", "Colors", "sum", "Calculator", "Tools"}
        ' The ByRef kind is a digit string: Function 0, Property 1, local Dim 2, Enum 3, Class 4
        ' and Namespace 5, traced pairwise through lines and names.
        Dim kinds() As String = {"0", "1", "3", "2", "4", "5"}
        For i As Integer = 0 To 5
            Dim kind As String = ""
            Assert.Equal(names(i), Helper.GetProcedureName(lines(i), kind))
            Assert.Equal(kinds(i), kind)
        Next

        Dim add As String = Selection("Public Function Add")
        Assert.Equal("Adds two numbers.", Helper.GetProcedureDescription(add))
        ' GetVariables rewrites its ByRef declaration argument into commented Dim lines. It
        ' creates and fills the variables list, which starts as Nothing, and returns the names
        ' joined by ", ".
        Dim declaration As String = add
        Dim variables As ArrayList = Nothing
        Assert.Equal("a, b", Helper.GetVariables(declaration, variables))
        Assert.Equal("'Dim a As Integer = Nothing" & vbCrLf & "'Dim b As Integer = Nothing" & vbCrLf, declaration)
        Assert.Equal({"a", "b"}, variables.ToArray())

        ' An undocumented declaration gets a skeleton. It has a region titled with the name, a
        ' "Description_missing" param tag for each parameter and the returns text, and its line
        ' breaks are Environment.NewLine, not the CRLF of the source.
        Dim skeleton As String = Helper.GetProcedureComments(lines(0) & vbCrLf)
        Assert.StartsWith("#Region  "" Add (_)""" & Environment.NewLine & Helper.CommentHeader, skeleton)
        Assert.Contains("''' <param name='a'> Description_missing </param>" & Environment.NewLine & Helper.CommentReturn, skeleton)
        ' A Class line gets the class remarks text in its skeleton.
        Assert.Contains(Helper.CommentRemarksClass, Helper.GetProcedureComments(lines(4)))

        Dim folder As String = LoggingTests.NewDir()
        Try
            Dim sourceFile As String = Path.Combine(folder, "Calculator.vb")
            Dim projectFile As String = Path.Combine(folder, "App.vbproj")
            File.WriteAllText(sourceFile, Source)
            ' The project file supplies RootNamespace. The Namespace line of the source supplies
            ' the class namespace, and the full namespace joins the two with a dot.
            File.WriteAllText(projectFile, "<Project>" & vbCrLf & "  <PropertyGroup>" & vbCrLf & "    <RootNamespace>My.App</RootNamespace>" & vbCrLf & "  </PropertyGroup>" & vbCrLf & "</Project>" & vbCrLf)
            Dim info As Helper.ProcedureInfo = Helper.GetAllProcedureInfo(add, sourceFile, projectFile)
            ' Add's summary has one line, so Summary and SummaryFirstLine agree. ProcedureType "0"
            ' is the same code GetProcedureName gives a Function.
            Assert.Equal({"My.App", "Tools", "My.App.Tools", "Calculator", "Add", "a, b", "0", "Adds two numbers.", "Adds two numbers."},
                         {info.RootNameSpace, info.ClassNameSpace, info.ClassNameSpaceFull, info.ClassName, info.ProcedureName, info.VariablesList, info.ProcedureType,
                          info.Summary, info.SummaryFirstLine})
            ' The comment is valid because both a and b have a param tag.
            Assert.True(info.IsCommentValid)
            ' name="x", as Visual Studio writes it, and a handler whose sender and e are documented are valid too.
            Assert.True(Helper.GetAllProcedureInfo(add.Replace("'a'", """a""").Replace("'b'", """b"""), sourceFile, projectFile).IsCommentValid)
            ' A click handler whose sender and e are both documented counts as valid too.
            Assert.True(Helper.GetAllProcedureInfo("    ''' <summary> Saves </summary>" & vbCrLf & "    ''' <param name='sender'>Button</param>" & vbCrLf &
                "    ''' <param name='e'>Click</param>" & vbCrLf & "    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs)" & vbCrLf, sourceFile, projectFile).IsCommentValid)
            ' VariablesList1 pairs each parameter with its param description in an expression that
            ' prints its value.
            Assert.Contains("""b(Second) = "" + b.ToString", info.VariablesList1)
            ' A param tag missing for a parameter makes the comment invalid.
            Assert.False(Helper.GetAllProcedureInfo(add.Replace("    ''' <param name='b'>Second</param>" & vbCrLf, ""), sourceFile, projectFile).IsCommentValid)

            ' A control's handler without a comment gets the control's name and a comment skeleton.
            info = Helper.GetAllProcedureInfo("    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs)" & vbCrLf, sourceFile, projectFile)
            ' The control name is the part before "_Click", and the short name its first three
            ' letters. The expected ActionName begins with "[" and the word the test gives for a
            ' button.
            Assert.Equal({"btnSave", "btn", "[Кнопка"}, {info.СontrolName, info.ShortName, info.ActionName})
            ' A handler with no comment gets a skeleton that documents sender.
            Assert.Contains("<param name='sender'>", info.ProcedureComment)
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub HelperFilesArePatchedAndTestResultsRead()
        Dim folder As String = LoggingTests.NewDir()
        Try
            Dim strings As String = Path.Combine(folder, "HelpText.vb")
            File.WriteAllText(strings, "Public Class HelpText" & vbCrLf &
                "    Friend Shared btnOk As String = ""Ok""" & vbCrLf &
                "    Friend Shared lblName As String = ""Name of the customer that the form shows""" & vbCrLf & "End Class" & vbCrLf)
            ' No line matches btnCancel, so a new Friend Shared line is added just before End
            ' Class, after the existing members.
            Assert.True(Helper.WriteToStrings(strings, "^.*\sbtnCancel\s.*\n", "btnCancel", "Cancel"))
            ' The existing btnOk line matches, so it is replaced in place and keeps its position.
            Assert.True(Helper.WriteToStrings(strings, "^.*\sbtnOk\s.*\n", "btnOk", "Okay"))
            Assert.Equal("Public Class HelpText" & vbCrLf &
                "    Friend Shared btnOk As String = ""Okay""" & vbCrLf &
                "    Friend Shared lblName As String = ""Name of the customer that the form shows""" & vbCrLf &
                "    Friend Shared btnCancel As String = ""Cancel""" & vbCrLf & "End Class" & vbCrLf, File.ReadAllText(strings))
            ' A Module keeps its End Module; the "end Module" inside "Friend Module" is no End line.
            File.WriteAllText(strings, "Friend Module HelpText" & vbCrLf & "End Module" & vbCrLf)
            Assert.True(Helper.WriteToStrings(strings, "^.*\sbtnOk\s.*\n", "btnOk", "Ok"))
            Assert.Equal("Friend Module HelpText" & vbCrLf & "    Friend Shared btnOk As String = ""Ok""" & vbCrLf & "End Module" & vbCrLf, File.ReadAllText(strings))

            Dim formFile As String = Path.Combine(folder, "Form1.vb")
            Dim form As String = "    Private Sub PrepareHelp()" & vbCrLf & "        btnOk.Text = ""Ok""" & vbCrLf & "    End Sub 'prepareHelp" & vbCrLf &
                "#Region ""ControlDescription""" & vbCrLf & "#End Region 'ControlDescription" & vbCrLf
            ' The pattern starts at btnOk, so the eight spaces before the match stay and the
            ' unindented replacement ends up indented. Each call's returned text is passed into
            ' the next, and the file read afterwards holds the final result.
            form = Helper.WriteToPrepareHelp("btnOk\.Text\s=\s"".*?""", "btnOk.Text = ""Okay""", form, formFile)
            ' Nothing matches btnCancel, so the line, with its own indentation, goes in just
            ' before "End Sub 'prepareHelp".
            form = Helper.WriteToPrepareHelp("btnCancel\.Text\s=\s"".*?""", "        btnCancel.Text = ""Cancel""", form, formFile)
            ' The description line goes in just before "#End Region 'ControlDescription".
            form = Helper.WriteToControlDescription("'\sbtnCancel\s-.*?$", "    ' btnCancel - Cancel", form, formFile)
            Assert.Equal("    Private Sub PrepareHelp()" & vbCrLf & "        btnOk.Text = ""Okay""" & vbCrLf & "        btnCancel.Text = ""Cancel""" & vbCrLf &
                "    End Sub 'prepareHelp" & vbCrLf & "#Region ""ControlDescription""" & vbCrLf & "    ' btnCancel - Cancel" & vbCrLf &
                "#End Region 'ControlDescription" & vbCrLf, File.ReadAllText(formFile))

            Dim results As String = Path.Combine(folder, "TestResult.xml")
            File.WriteAllText(results, "<?xml version=""1.0""?>" & vbCrLf & "<test-results name=""App.Tests.dll"" total=""5"" errors=""0"" failures=""2"" not-run=""0"">" & vbCrLf & "</test-results>" & vbCrLf)
            ' The result is 2, the same as failures, since errors is 0 here.
            Assert.Equal(2, Helper.GetTestResults(results))
            ' A results file that does not exist gives -1.
            Assert.Equal(-1, Helper.GetTestResults(Path.Combine(folder, "none.xml")))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ProcedureMetricsAreCounted()
        Dim metrics As CodeMetrics.Metrics = CodeMetrics.GetProcedireMetrics(Source, "Add")
        Assert.Equal("Add", metrics.procedureName)
        ' 10 lines: a comment, a blank line and a continued line leave 7 of code; one For adds a path.
        Assert.Equal({10, 1, 1, 1, 7, 2}, {metrics.totalLinesProcedure, metrics.commnentsLine, metrics.emptyLinesCount,
                                           metrics.logicalLines, metrics.linesOfCode, CInt(metrics.cyclomaticComplexity)})
        ' Save has one If, so its complexity is 2 as well.
        Assert.Equal(2, CodeMetrics.GetProcedireMetrics(Source, "Save").cyclomaticComplexity)
        ' A procedure name not in the source gives metrics whose procedureName is Nothing.
        Assert.Null(CodeMetrics.GetProcedireMetrics(Source, "Missing").procedureName)
    End Sub

End Class
