Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Text.RegularExpressions
Imports System.Threading
Imports SysaLix.Common
Imports SysaLix.Common.RegexExp
Imports SysaLix.Common.Text
Imports Xunit

''' <summary>
''' Covers HTML escaping and link extraction, Russian text unescaping, FindReplace's background
''' parsing with its events, regex matching and replacement rules, command-line switch parsing in a
''' child process, and the GetTimeDiff format.
''' </summary>
Public Class RegexHtmlTests
    ''' <summary>
    ''' Upper- and lowercase Russian letters, Ё and ё included; several conversions below must
    ''' return this string unchanged after a round trip.
    ''' </summary>
    Private Const Alphabet As String = "АБВГДЕЁЖЗИЙКЛМНОПРСТУФХЦЧШЩЪЫЬЭЮЯабвгдеёжзийклмнопрстуфхцчшщъыьэюя"

    <Fact>
    Public Sub HtmlIsWrittenEscapedAndStripped()
        ' With a depth of 1 the element is expected after a CRLF and one tab, and its text is
        ' escaped: "<" becomes "&lt;" and "&" becomes "&amp;".
        Assert.Equal(vbCrLf & vbTab & "<name>a&lt;b &amp; c</name>", HtmlHelper.WriteElement("name", "a<b & c", 1))
        ' The overload without text writes only the opening tag, and depth 0 adds no tab after the
        ' CRLF.
        Assert.Equal(vbCrLf & "<x>", HtmlHelper.WriteElement("x", 0))
        Assert.Equal("it&apos;s &quot;q&quot; &gt;", HtmlHelper.StringToHtml("it's ""q"" >"))
        ' StripTags removes the tags without adding spaces, so the only space in "a c" is the one
        ' already in the input.
        Assert.Equal("a c", HtmlHelper.StripTags("a <b>c</b>"))
    End Sub

    <Fact>
    Public Sub LinksAreTakenFromHtmlByType()
        ' The page mixes absolute http and https anchors, a relative image, a bookmark anchor and
        ' a CSS url() with no tag attribute, so each HrefType filter has something to keep and
        ' something to drop.
        Const page As String = "<a href=""http://ex.com/p.html"" >x</a> <a href=""https://ex.com/s.html"" >s</a> <img src=""img/a.png"" alt=""""> <a href=""#top"" >t</a>" &
                               "<div style=""background-image: url('bg.gif')""></div>"
        ' Empty strings in the result are dropped before comparing, so only the order and content
        ' of the real links are checked.
        Dim links As Func(Of HtmlHelper.HrefType, String()) =
            Function(type) HtmlHelper.GetRefFromHtml(page, type).Where(Function(s) s <> "").ToArray()
        ' All lists anchors first, then img sources, then url() values; the bookmark comes back as
        ' "top", without its "#".
        Assert.Equal({"http://ex.com/p.html", "https://ex.com/s.html", "top", "img/a.png", "bg.gif"}, links(HtmlHelper.HrefType.All))
        Assert.Equal({"http://ex.com/p.html", "https://ex.com/s.html"}, links(HtmlHelper.HrefType.External))
        ' Internal is All without the two absolute links.
        Assert.Equal({"top", "img/a.png", "bg.gif"}, links(HtmlHelper.HrefType.Internal))
        ' Only InternalBookMark keeps the leading "#".
        Assert.Equal({"#top"}, links(HtmlHelper.HrefType.InternalBookMark))
    End Sub

    <Fact>
    Public Sub EscapedRussianIsRestored()
        ' The expected output pairs each entity with one letter in order, so &Agrave; becomes А
        ' and &yuml; becomes я.
        Assert.Equal("ЪЫЬъыьАя", HtmlHelper.RestoreRussianAgraveToA("&Uacute;&Ucirc;&Uuml;&uacute;&ucirc;&uuml;&Agrave;&yuml;"))
        ' EscapeDataString writes the UTF-8 bytes as uppercase escapes such as %D0%90, which are
        ' decoded, while the trailing lowercase "%d0%9c" is expected to stay as written.
        Assert.Equal(Alphabet & " %d0%9c", HtmlHelper.RusUriToRus(Uri.EscapeDataString(Alphabet & " ") & "%d0%9c"))
        ' Nothing gives an empty string, not Nothing.
        Assert.Equal("", HtmlHelper.RusUriToRus(Nothing))
        ' Ё and ё are left out of the RTF case, so it checks only the other letters.
        Dim noYo As String = Alphabet.Replace("Ё", "").Replace("ё", "")
        Assert.Equal(noYo & noYo, HtmlHelper.RusRtfToRus(String.Concat(noYo.Select(Function(c) "\u" & AscW(c) & "?")) &
                                                        String.Concat(noYo.Select(Function(c) "u" & AscW(c) & "?"))))
        ' Each letter is written as %u and four lowercase hex digits, so А becomes %u0410.
        Assert.Equal(Alphabet, HtmlHelper.RusUriRequestToRus(String.Concat(Alphabet.Select(Function(c) "%u" & Hex(AscW(c)).ToLower().PadLeft(4, "0"c)))))
        ' UTF-8 bytes read in the Windows-1251 code page of a Russian program.
        Dim old As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' BytesToString reads bytes in the culture's ANSI code page; the culture is put back in
        ' Finally so later code on this thread is unaffected.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("ru-RU")
        Try
            ' Each UTF-8 byte becomes one character here, so every letter turns into two
            ' characters that RusUri2Rus has to join back.
            Dim read As String = Helper.Strings.BytesToString(System.Text.Encoding.UTF8.GetBytes(Alphabet))
            ' The instance method must also decode the trailing %20 into a space.
            Assert.Equal(Alphabet & " ", New HtmlHelper().RusUri2Rus(read & "%20"))
        Finally
            Thread.CurrentThread.CurrentCulture = old
        End Try
    End Sub

    ' Starts a background parse and waits for ParseFinished; each match's items are joined by "|".
    Private Shared Function Parse(ByVal text As String, ByVal start As Action(Of FindReplace), Optional ByVal abort As Boolean = False) As String()
        ' All handlers below share this finder, and found is filled from whichever thread raises
        ' MatchFound.
        Dim finder As New FindReplace(text)
        Dim found As New List(Of String)
        Dim started As Boolean
        Using done As New ManualResetEvent(False)
            AddHandler finder.ParseStarted, Sub() started = True
            ' Each match arrives as a list of items, such as the whole tag, the address and the
            ' link text.
            AddHandler finder.MatchFound, Sub(items)
                                              found.Add(String.Join("|", items))
                                              finder.Abort = abort
                                          End Sub
            AddHandler finder.ParseFinished, Sub() done.Set()
            start(finder)
            ' The 10-second limit makes a missing ParseFinished fail instead of hanging.
            Assert.True(done.WaitOne(10000))
        End Using
        Assert.True(started)
        ' NumberFound must agree with the number of MatchFound events raised.
        Assert.Equal(found.Count, finder.NumberFound)
        Return found.ToArray()
    End Function

    <Fact>
    Public Sub ParsingRunsInTheBackgroundAndRaisesEvents()
        Const page As String = "<A HREF=""a.html"">A</a> <a href=""mailto:me@ex.com"">me</a> <img src='p.png'>"
        ' Matching ignores case, so "<A HREF" counts as a link, and the img tag is not a link.
        Assert.Equal({"<A HREF=""a.html"">A</a>|a.html|A", "<a href=""mailto:me@ex.com"">me</a>|mailto:me@ex.com|me"}, Parse(page, Sub(f) f.ParseLinks()))
        ' Only the mailto anchor counts as an email.
        Assert.Equal({"<a href=""mailto:me@ex.com"">me</a>|mailto:me@ex.com|me"}, Parse(page, Sub(f) f.ParseEmails()))
        ' A single-quoted src is accepted.
        Assert.Equal({"<img src='p.png'>|p.png"}, Parse(page, Sub(f) f.ParseImages()))
        ' The count 3 asks for the whole match plus two groups; \w stops at the dot, so "ex.com"
        ' gives "ex".
        Assert.Equal({"me@ex|me|ex"}, Parse(page, Sub(f) f.ParseCustom("(\w+)@(\w+)", 3)))
        ' The page has five tags: two opening anchors, two closing ones and the img.
        Assert.Equal(5, Parse(page, Sub(f) f.ParseHTML()).Length)
        ' Aborted after the first tag, whose second item is empty.
        Assert.Equal({"<A HREF=""a.html"">|"}, Parse(page, Sub(f) f.ParseHTML(), True))
        ' A bad pattern or a missing text ends the parse.
        Assert.Empty(Parse(page, Sub(f) f.ParseCustom("(", 1)))
        Assert.Empty(Parse(Nothing, Sub(f) f.ParseHTML()))
    End Sub

    <Fact>
    Public Sub MatchesAreFoundInTextAndLines()
        ' The digit runs appear out of sorted order (b22, a1, c333), so sorting and first/last
        ' choices show up in the results.
        Dim finder As New FindReplace("b22 a1 c333")
        ' GetOneMatch returns the first match, "22".
        Assert.Equal("22", finder.GetOneMatch("\d+"))
        Assert.Equal("333", finder.GetOneMatchByNumber("\d+", FindReplace.numberMatch.Last))
        ' No match gives an empty string.
        Assert.Equal("", finder.GetOneMatchByNumber("x", FindReplace.numberMatch.First))
        ' The fourth argument True sorts the matches, turning b22, a1, c333 into a1, b22, c333.
        Assert.Equal({"a1", "b22", "c333"}, finder.GetMatchArrayList("\w\d+", , , True).ToArray())
        ' An empty pattern returns Nothing rather than an empty list.
        Assert.Null(finder.GetMatchArrayList(""))
        Dim isError As Boolean
        ' A pattern that does not parse is reported through the ByRef flag.
        finder.GetMatchArrayList("(", isError)
        Assert.True(isError)
        ' The first match of this pattern is b22.
        Dim first As Match = finder.GetMatchObject("(\w)(\d+)")
        ' Given the match b22, the argument 1 yields the two groups of the next match, a1.
        Assert.Equal({"a", "1"}, finder.GetMatchGroups(first, 1))
        ' Group 2 is taken from every match in order: 22, 1, 333.
        Assert.Equal({"22", "1", "333"}, finder.GetGroupsByNumber(first, 2))
        Assert.Empty(finder.GetGroupsByNumber(finder.GetMatchObject("x(\d)"), 1))
        Assert.Equal(3, finder.GetMatchCollection("\d+").Count)
        Dim lines As String() = {"' b1", "x", Nothing, "b2", "b3"}
        Assert.Equal(0S, finder.GetMatchFromArrayLine(lines, "b\d", 0, 4, True))
        Assert.Equal(3S, finder.GetMatchFromArrayLine(lines, "b\d", 0, 4, True, "'"))
        ' With False the last matching line, "b3" at index 4, is returned.
        Assert.Equal(4S, finder.GetMatchFromArrayLine(lines, "b\d", 0, 4, False))
        ' No match in range gives -1, as a Short.
        Assert.Equal(-1S, finder.GetMatchFromArrayLine(lines, "z", 0, 4, True))
    End Sub

    <Fact>
    Public Sub TextIsReplacedByRegexRules()
        Dim finder As New FindReplace("a1b22")
        ' Every digit run is replaced.
        Assert.Equal("a#b#", finder.Replace("\d+", "#"))
        Assert.Equal("", finder.Replace("x", "#"))
        Assert.Equal("a1b22", finder.Replace2("x", "#"))
        ' Replace2 ignores case by default, so "A" matches "a".
        Assert.Equal("x1b22", finder.Replace2("A", "x"))
        ' With the WC option the uppercase pattern no longer matches.
        Assert.Equal("a1b22", finder.Replace2("A", "x", FindReplace.regexExpOptions.WC))
        ' The marker inside the brackets stands for the matched text, so "1" becomes "[1]" and
        ' "22" becomes "[22]".
        Assert.Equal("a[1]b[22]", finder.ReplaceMatchItSelf("\d+", "[></\str/\regex/\><]"))
        Assert.Equal("a[1]b[22]", finder.ReplaceMatchItSelf("z", "[></\str/\regex/\><]"))
        Dim failed As Boolean
        finder.ReplaceMatchItSelf("(", "x", failed)
        Assert.True(failed)
        ' Rules are split on "#"; the one starting with "#" changes nothing, and the other turns
        ' each digit into X.
        Assert.Equal("aXbX", finder.RegexsStringReplacement("a1b2", {"#comment#67#Y", "\d#67#X"}))
        Assert.Equal("ab", finder.RegexsStringReplacement("ab", {"\d#67#X"}))
        ' $1 refers to the first group and the last field names a RegexOptions member.
        Assert.Equal("<1>-<2>", FindReplace.RegexReplacement("1-2", {"(\d)#<$1>#RegexOptions.None", "skipped"}))
        ' Option names are comma-separated, with or without the "RegexOptions." prefix, and added:
        ' IgnoreCase (1) plus Multiline (2) gives 3.
        Assert.Equal(3, FindReplace.GetRegexOptionsNumber("IgnoreCase, RegexOptions.Multiline"))
        Assert.Equal(0, FindReplace.GetRegexOptionsNumber(""))
        Dim dir As String = LoggingTests.NewDir()
        Try
            Dim textFile As String = Path.Combine(dir, "a.txt")
            Dim otherFile As String = Path.Combine(dir, "b.txt")
            ' The backslash is literal and must come through the regex pass untouched.
            File.WriteAllText(textFile, "x1\y")
            File.WriteAllText(otherFile, "z2")
            ' "\r\n" in the replacement becomes a real CRLF, and each file is written back with a
            ' CRLF after its last line; True means something was replaced.
            Assert.True(finder.RegexFolderReplacement({textFile, otherFile}, {"\d#67#N\r\n"}))
            Assert.Equal("xN" & vbCrLf & "\y" & vbCrLf, File.ReadAllText(textFile))
            Assert.Equal("zN" & vbCrLf, File.ReadAllText(otherFile))
            ' After the first pass the file has no digits, so nothing is replaced and the result
            ' is False.
            Assert.False(finder.RegexFolderReplacement({textFile}, {"\d#67#N"}))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    ' Entry of the child process that CommandLineSwitchesAreReadFromTheProcess starts with switches.
    Public Shared Sub CommandLineChild(ByVal args As String())
        ' Switches on the command line below start with "/" and take a value after ":" or "=".
        Dim switches As New CommandLine(args)
        ' Keys are sorted so the printed order does not depend on the collection's order.
        For Each key As String In switches.Keys.Cast(Of String)().OrderBy(Function(k) k)
            Console.Write(key & "=" & switches(key) & ";")
        Next
        ' Expected output: keys are lowercased, a bare switch gets an empty value, and the
        ' repeated /PORT:1 leaves port at 8080 and sets errors.
        Console.Write(If(switches.errors = "", "", "error"))
    End Sub

    <Fact>
    Public Sub CommandLineSwitchesAreReadFromTheProcess()
        ' An empty argument array yields no switches.
        Assert.Equal(0, New CommandLine(New String() {}).Count)
        ' A tiny program beside the test assembly whose Main calls CommandLineChild.
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        ' A unique file name keeps runs from overwriting each other's program.
        Dim name As String = "cl" & Guid.NewGuid().ToString("N") & ".exe"
        ' The program is saved in the test's base directory so the child can load the test
        ' assembly that holds CommandLineChild.
        Dim builder As AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName(Path.GetFileNameWithoutExtension(name)), AssemblyBuilderAccess.Save, dir)
        ' Giving the module the assembly's file name keeps the program in one file.
        Dim program As TypeBuilder = builder.DefineDynamicModule(name, name).DefineType("Program")
        Dim main As MethodBuilder = program.DefineMethod("Main", MethodAttributes.Public Or MethodAttributes.Static, Nothing, {GetType(String())})
        Dim il As ILGenerator = main.GetILGenerator()
        ' Main passes its argument array straight to CommandLineChild and returns.
        il.Emit(OpCodes.Ldarg_0)
        il.Emit(OpCodes.Call, GetType(RegexHtmlTests).GetMethod("CommandLineChild"))
        il.Emit(OpCodes.Ret)
        ' The type has to be created before the entry point is set and the assembly saved.
        program.CreateType()
        builder.SetEntryPoint(main)
        builder.Save(name)
        Dim exe As String = Path.Combine(dir, name)
        Try
            ' On Mono the program is started through the mono launcher, with the quoted path as
            ' its first argument.
            Dim onMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing
            Dim start As New ProcessStartInfo(If(onMono, "mono", exe), If(onMono, """" & exe & """ ", "") & "/port:8080 /debug /mode=fast /PORT:1") With
                {.UseShellExecute = False, .RedirectStandardOutput = True}
            Using child As Process = Process.Start(start)
                ' The child is killed if it runs past 30 seconds, so the read that follows cannot
                ' wait forever.
                If Not child.WaitForExit(30000) Then child.Kill()
                Assert.Equal("debug=;mode=fast;port=8080;error", child.StandardOutput.ReadToEnd())
            End Using
        Finally
            File.Delete(exe)
        End Try
    End Sub

    <Fact>
    Public Sub TimeDiffShowsMinutesSecondsAndMilliseconds()
        ' The previous time is taken as GetTimeDiff takes the present one: the time of day to whole seconds.
        Dim previous As Date = CDate(Now.AddSeconds(-65).ToLongTimeString())
        ' 65 seconds earlier should show as 1:5, or 1:6 across a second boundary, in minutes, then
        ' seconds without padding, then up to three digits of milliseconds.
        Assert.Matches("^1:[56]сек\. \d{1,3}$", Performance.GetTimeDiff(previous, 0))
        ' The second argument in milliseconds takes one second off the difference.
        Assert.Matches("^1:[45]сек\. \d{1,3}$", Performance.GetTimeDiff(previous, 1000))
        ' At 60 seconds less 1000 ms the result falls at the minute boundary, either 0:59 or 1:0.
        Assert.Matches("^(0:59|1:0)сек\. \d{1,3}$", Performance.GetTimeDiff(CDate(Now.AddSeconds(-60).ToLongTimeString()), 1000))
    End Sub
End Class
