Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Strs = SysaLix.Common.Helper.Strings
Imports Xunit

Public Class StringsTests
    Private Const Alphabet As String = "АБВГДЕЁЖЗИЙКЛМНОПРСТУФХЦЧШЩЪЫЬЭЮЯабвгдеёжзийклмнопрстуфхцчшщъыьэюя"

    ' Asc and Chr follow the thread culture's ANSI code page, as in a Russian program.
    Private Shared Sub UnderRussianCulture(ByVal job As Action)
        Dim old As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("ru-RU")
        Try
            job()
        Finally
            Thread.CurrentThread.CurrentCulture = old
        End Try
    End Sub

    <Fact>
    Public Sub PairsReplaceTextInListOrder()
        ' Entries are split on ", " and then on the first "=", so "c=d=e" gives key c and value
        ' "d=e".
        Dim pairs As String(,) = Strs.GetArrayReplacements("a=b, c=d=e")
        Assert.Equal({"a", "b", "c", "d=e"}, {pairs(0, 0), pairs(0, 1), pairs(1, 0), pairs(1, 1)})
        ' An entry without "=" makes GetArrayReplacements throw.
        Assert.Throws(Of Exception)(Function() Strs.GetArrayReplacements("a"))
        ' Pairs are applied in list order to the whole text: "abx" becomes "bbx", then "ccx".
        Assert.Equal("ccx", Strs.ReplaceUserInputByTableValue("abx", "a=b,b=c"))
        Assert.Equal("yb", Strs.ReplaceUserInputByTableValue("ab", "a=y"))
        ' A table without "=" leaves the input unchanged instead of throwing.
        Assert.Equal("ab", Strs.ReplaceUserInputByTableValue("ab", "a"))
    End Sub

    <Fact>
    Public Sub TextIsSplitJoinedTrimmedAndCounted()
        Dim parts As String() = {""}
        ' The array is filled ByRef; the inner empty field is kept and the trailing one dropped.
        Strs.Split("a,,b,", ",", parts)
        Assert.Equal({"a", "", "b"}, parts)
        parts = {""}
        ' The fifth argument is trimmed from each part, so "-a-" gives "a".
        Strs.Split("-a-;b", ";", parts, -1, "-")
        Assert.Equal({"a", "b"}, parts)
        ' CRLF and a lone CR end a line, but a lone LF does not.
        Assert.Equal({"l1", "l2", "l3" & vbLf & "x"}, Strs.StringToArray("l1" & vbCrLf & "l2" & vbCr & "l3" & vbLf & "x"))
        ' An empty string gives Nothing.
        Assert.Null(Strs.StringToArray(""))
        ' A source file of many thousand lines.
        Assert.Equal(33000, Strs.StringToArray(String.Join(vbCrLf, Enumerable.Repeat("l", 33000))).Length)
        ' The separator follows every item, the last included.
        Assert.Equal("a,b,", Strs.ArrayToString({"a", "b"}, ","))
        Assert.Equal("a", Strs.Trim("--a--", "-"))
        ' Any character of the second string is trimmed, so "abc" loses a and b.
        Assert.Equal("c", Strs.Trim("abc", "ab"))
        Assert.Equal(2, Strs.CountSubstringInString("a,b,c", ","))
        ' Occurrences are counted as they appear: "one" three times.
        Assert.Equal(3, Strs.CountSubstringInString("one two one three one", "one"))
        Assert.Equal(0, Strs.CountSubstringInString("abc", "x"))
        Assert.Equal({"a", "b", "c"}, Strs.AddArray({"a"}, {"b", "c"}))
        Dim b As String() = {"b"}
        ' When the first array is Nothing the second comes back as the same instance.
        Assert.Same(b, Strs.AddArray(Nothing, b))
        ' Nothing and empty lines are removed, and True sorts the rest.
        Assert.Equal({"a", "b"}, Strs.RemoveEmptyLinesFromArray({"b", Nothing, "", "a"}, True))
        ' Each item is turned into a string, so 1 becomes "1".
        Assert.Equal({"x", "1"}, Strs.ArrayListToArray(New ArrayList From {"x", 1}))
    End Sub

    <Fact>
    Public Sub TablesAreBuiltFromPairsAndSortedByList()
        Dim table As Hashtable = Nothing
        ' "Key" is lowercased and its quotes stripped; "KEY|w" lowers to the same key and is not
        ' taken, so count is 2 and value stays "v"; "x" maps to itself and Nothing is skipped.
        Strs.ArrayToHashTable({"Key|""v""", "KEY|w", "x", Nothing}, table, "|", True, "tolower")
        Assert.Equal(2, table.Count)
        Assert.Equal("v", table("key"))
        Assert.Equal("x", table("x"))
        Dim listTable As Hashtable = Nothing
        ' With default arguments "a|1" gives key "a" and value "|1", keeping the "|".
        Strs.ArrayToHashTable(New ArrayList From {"a|1", "b"}, listTable)
        Assert.Equal({"|1", "b"}, {listTable("a"), listTable("b")})
        Dim rows As String() = Strs.HashTableToArray(table, "=")
        ' Hashtable order is not fixed, so rows are sorted before comparing.
        Array.Sort(rows)
        Assert.Equal({"key=v", "x=x"}, rows)
        ' With "?" as the separator only the keys are returned.
        rows = Strs.HashTableToArray(table, "?")
        Array.Sort(rows)
        Assert.Equal({"key", "x"}, rows)
        Dim pair As Strs.arrayListPair = Strs.HashTableToArrayList(table, True).Cast(Of Strs.arrayListPair)().Single(Function(p) p.key = "key")
        Assert.Equal("v", pair.value)
        Assert.Equal(2, Strs.HashTableToArrayList(table).Count)
        rows = {"b|2", "c|3", "a|1"}
        ' Rows follow the key order of the list, and "c|3", whose key is not listed, goes last.
        Assert.True(Strs.SortByList(rows, {"a", "b"}))
        Assert.Equal({"a|1", "b|2", "c|3"}, rows)
        ' A key that ends another key takes only its own entry.
        rows = {"ba|1", "b|2", "a|3"}
        Assert.True(Strs.SortByList(rows, {"a", "ba"}))
        Assert.Equal({"a|3", "ba|1", "b|2"}, rows)
        ' A Nothing row makes SortByList return False.
        Assert.False(Strs.SortByList({Nothing, "a|1"}, {"a"}))
    End Sub

    <Fact>
    Public Sub ComboIsFilledFromAppSettingsKey()
        Dim dir As String = LoggingTests.NewDir()
        Dim config As String = Path.Combine(dir, "app.config")
        File.WriteAllText(config, "<?xml version=""1.0"" encoding=""utf-8""?><configuration><appSettings>" &
                                  "<add key=""colors"" value=""red|green|blue|1"" /></appSettings></configuration>")
        Try
            Using combo As New ComboBox
                Dim file As String = config
                ' The last field is the index to select: red, green and blue are added and index
                ' 1, green, is selected.
                Assert.True(Strs.FillComboByKey(combo, file, "colors"))
                Assert.Equal({"red", "green", "blue"}, combo.Items.Cast(Of String)())
                Assert.Equal("green", combo.SelectedItem)
                ' A missing key gives False and leaves the ByRef file path as it was.
                Assert.False(Strs.FillComboByKey(combo, file, "missing"))
                Assert.Equal(config, file)
                Dim list As String = "a|b|x"
                ' A last field that is not a number gives False.
                Assert.False(Strs.FillCombo(combo, list))
            End Using
            ' FillArrayByKey returns every field, the index included.
            Assert.Equal({"red", "green", "blue", "1"}, Strs.FillArrayByKey(config, "colors"))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub CyrillicBytesFollowTheRussianCodePage()
        UnderRussianCulture(
            Sub()
                ' Under Windows-1251 Ж is byte 198, and a stays 97.
                Assert.Equal(New Byte() {198, 97}, Strs.StringToBytes("Жa"))
                Assert.Null(Strs.StringToBytes(""))
                Assert.Equal("Жa", Strs.BytesToString(New Byte() {198, 97}))
                ' With True each byte is read as Latin-1, so 198 becomes Æ.
                Assert.Equal("Æa", Strs.BytesToString(New Byte() {198, 97}, True))
                ' ISO 8859-5 places the letters 16 below Windows-1251.
                Dim iso As String = Strs.Convert1251To8859("Жук")
                ' Ж 198 less 16 is 182 (&HB6), у 243 gives 227 (&HE3), к 234 gives 218 (&HDA).
                Assert.Equal(New Byte() {&HB6, &HE3, &HDA}, Strs.StringToBytes(iso))
                ' False shifts the letters back up.
                Assert.Equal("Жук", Strs.Convert1251To8859(iso, False))
                ' DOS 866 places А to п 64 below Windows-1251 and р to я 16 below.
                Assert.Equal(New Byte() {&H9F, &HE0, &HE0, &HA0}, Strs.StringToBytes(Strs.GetRusShift("Ярра")))
                ' Shifted р is byte 224, which reads back as а, checked over 33000 characters.
                Assert.Equal(New String("а"c, 33000), Strs.GetRusShift(New String("р"c, 33000)))
                ' Text written in code page 866 and read in 1251.
                Dim dos As String = Strs.BytesToString(System.Text.Encoding.GetEncoding(866).GetBytes("Объект тень ОБЪЕКТ ТЕНЬ"))
                Dim errorText As String = ""
                ' errorText is filled ByRef and stays empty when the text converts.
                Assert.Equal("Объект тень ОБЪЕКТ ТЕНЬ", Strs.UTF8CyrToWinCyr(dos, errorText))
                Assert.Equal("", errorText)
                ' A text of more than 32767 bytes.
                Assert.Equal(String.Concat(Enumerable.Repeat("Объект тень ОБЪЕКТ ТЕНЬ", 800)), Strs.UTF8CyrToWinCyr(String.Concat(Enumerable.Repeat(dos, 800)), errorText))
                ' Latin text passes through, and errorText can be left out.
                Assert.Equal("abc", Strs.UTF8CyrToWinCyr("abc"))
            End Sub)
    End Sub

    <Fact>
    Public Sub RussianIsTransliterated()
        ' The colon is dropped and the backslash becomes a space.
        Assert.Equal("Kolbasa SHuka JandAIN1 x", Strs.RusToLat("Колбаса Щука: Ж&Я#1\x"))
        ' With True the backslash is kept.
        Assert.Equal("a\b", Strs.RusToLat("а\б", True))
        ' RusToLat2 reads Windows-1251 text whose bytes were taken as Latin-1 characters.
        UnderRussianCulture(Sub() Assert.Equal(Strs.RusToLat(Alphabet & ":\"), Strs.RusToLat2(Strs.BytesToString(Strs.StringToBytes(Alphabet & ":\"), True))))
    End Sub

    <Fact>
    Public Sub TextIsMadeSafeForHtmlAndFiles()
        Assert.Equal("a&lt;b&gt;&nbsp;&nbsp;&amp; &quot;c&quot;<br>d<br>e", Strs.TextToHtml("a<b>  & ""c""" & vbCrLf & "d" & vbLf & "e", False))
        Assert.Contains("charset=windows-1251", Strs.TextToHtml("x"))
        Dim html As String = "<p>text</p>"
        ' The first listed tag is cut from the start of the text and handed back through the ByRef
        ' html; the rest is returned.
        Assert.Equal("text</p>", Strs.ValidateTag(html, "<p>, </p>"))
        Assert.Equal("<p>", html)
        html = "<p>text</p>"
        ' With False the closing tag is cut from the end instead.
        Assert.Equal("<p>text", Strs.ValidateTag(html, "<p>, </p>", False))
        Assert.Equal("</p>", html)
        html = "<b>text</b>"
        ' When no listed tag is found the text comes back whole and html is set to an empty
        ' string.
        Assert.Equal("<b>text</b>", Strs.ValidateTag(html, "<p>"))
        Assert.Equal("", html)
        ' < > : , ? and * are removed.
        Assert.Equal("abcd.txt", Strs.SafeFileName("a<b>:c,d?*.txt"))
        Dim value As String = "10.5"
        ' value is updated ByRef; the expected text comes from 12.5D.ToString so the culture's
        ' decimal separator does not matter.
        Assert.Equal(12.5D.ToString, Strs.AddNumber(value, "+", "2"))
        Assert.Equal(12.5D.ToString, value)
        ' An operator it does not handle gives a string starting with "False,".
        Assert.StartsWith("False,", Strs.AddNumber("1", "*", "2"))
        ' Output is padded to an even number of digits: 256 gives "0100", and 2^32, past Integer
        ' range, gives "0100000000".
        Assert.Equal({"00", "FF", "0100", "0100000000"}, {Strs.DecToHex(0), Strs.DecToHex(255), Strs.DecToHex(256), Strs.DecToHex(2 ^ 32)})
        Assert.StartsWith(Date.Now.ToString("yyyy-MM-dd") & "_", Strs.DateYYYYMMDD("-"))
        ' A drive letter or UNC prefix is removed, and a path with neither gives an empty string.
        Assert.Equal({"dir\f", "srv\share\f", ""}, {Strs.GetPathWithoutDrive("C:\dir\f"), Strs.GetPathWithoutDrive("\\srv\share\f"), Strs.GetPathWithoutDrive("dir\f")})
        Dim dir As String = LoggingTests.NewDir()
        Try
            Dim pad As String = Path.Combine(dir, "pad.xml")
            File.WriteAllText(pad, "<XML_DIZ_INFO><Program_Info><Program_Version>1.2.3</Program_Version></Program_Info></XML_DIZ_INFO>")
            ' The dots are dropped from "1.2.3" to give 123; a missing file gives 0.
            Assert.Equal(123, Strs.GetVersionFromPAD(pad))
            Assert.Equal(0, Strs.GetVersionFromPAD(Path.Combine(dir, "none.xml")))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
