Imports System.IO
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports Microsoft.Win32
Imports SysaLix.Common.Coding
Imports SysaLix.Common.IO
Imports Xunit

''' <summary>
''' Each test works in its own empty folder under the temp path, made in the constructor and deleted
''' with its contents in Dispose.
''' </summary>
Public Class FilesTests
    Implements IDisposable

    ''' <summary>
    ''' Two Cyrillic lines joined by CRLF, written in UTF-8 or in code page 1251 depending on the
    ''' test.
    ''' </summary>
    Private Const Cyrillic As String = "Привет, мир" & vbCrLf & "строка 2"
    Private Shared ReadOnly Win1251 As Encoding = Encoding.GetEncoding(1251)
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "files-" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Serializable with public fields, so XmlSerializer, SoapFormatter and BinaryFormatter can all
    ''' write and read it.
    ''' </summary>
    <Serializable>
    Public Class Item
        Public Name As String
        Public Count As Integer
    End Class

    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' The name may hold subfolders, which are created first; without an encoding the text is UTF-8
    ''' with no preamble; the full path is returned.
    ''' </summary>
    Private Function MakeFile(name As String, text As String, Optional enc As Encoding = Nothing) As String
        Dim p As String = Path.Combine(dir, name)
        Directory.CreateDirectory(Path.GetDirectoryName(p))
        File.WriteAllText(p, text, If(enc, New UTF8Encoding(False)))
        Return p
    End Function

    ''' <summary>
    ''' Reduces paths to bare file names and sorts them, so sets can be compared whatever order the
    ''' file system lists them in.
    ''' </summary>
    Private Shared Function Names(list As IEnumerable) As String()
        Return list.Cast(Of String).Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub TextFilesAreReadInUtf8TheDefaultAndACyrillicCodePage()
        Dim utf8 As String = MakeFile("utf8.txt", Cyrillic)
        Dim cp1251 As String = MakeFile("1251.txt", Cyrillic, Win1251)
        Dim err As String = "", enc As String = ""
        ' The ByRef arguments come back filled: enc names the encoding found ("UTF8" for the
        ' Cyrillic file, "Default" for pure ASCII) and err stays empty.
        Assert.Equal(Cyrillic, FilesAndDir.FileToString(utf8, err, enc))
        Assert.Equal("UTF8", enc)
        Assert.Equal("plain", FilesAndDir.FileToString(MakeFile("ascii.txt", "plain"), err, enc))
        Assert.Equal("Default", enc)
        Assert.Equal("", err)
        ' No ".u.bak" copy is left beside the file that was read.
        Assert.False(File.Exists(utf8 & ".u.bak"))
        ' A name too long to take a suffix leaves no room for a copy beside the file.
        Assert.Equal(Cyrillic, FilesAndDir.FileToString(MakeFile(New String("n"c, 250) & ".txt", Cyrillic), err, enc))
        Assert.Equal("", err)
        Assert.Equal(Cyrillic, FilesAndDir.FileToString(cp1251, Win1251))
        Assert.Equal(Cyrillic, FilesAndDir.FileToStringBuilder(utf8, Encoding.UTF8).ToString())
        ' The second argument is left out; lines are split at CRLF and come back without it.
        Assert.Equal({"Привет, мир", "строка 2"}, FilesAndDir.FileToArray(utf8, , FilesAndDir.Codes.UTF8))
        ' ReadFileStream ends every line with Environment.NewLine, the last one too.
        Assert.Equal("Привет, мир" & Environment.NewLine & "строка 2" & Environment.NewLine, FilesAndDir.ReadFileStream(File.OpenRead(utf8)))
        Dim reader As New Streams
        ' The Encode/CodePage pair and the Encoding overload read the same text.
        Assert.Equal(Cyrillic, reader.FileToStrBuilder(cp1251, Encode.ANSI, CodePage.CYRILLIC_WINDOWS).ToString())
        Assert.Equal(Cyrillic, reader.FileToStrBuilder(utf8, Encoding.UTF8).ToString())
        ' A missing file gives "" from FileToString and Nothing from the array and builder readers.
        Dim missing As String = Path.Combine(dir, "missing.txt")
        Assert.Equal("", FilesAndDir.FileToString(missing, Encoding.UTF8))
        Assert.Null(FilesAndDir.FileToArray(missing))
        Assert.Null(reader.FileToStrBuilder(missing, Encode.UTF8, CodePage.DEFAULT))
    End Sub

    <Fact>
    Public Sub FilesAreWrittenAndAppendedInTheirEncoding()
        ' The "new" folder does not exist yet.
        Dim p As String = Path.Combine(dir, "new", "w.txt")
        ' WriteFile makes the folder, trims one trailing line break and ends the text with CRLF.
        Assert.True(FilesAndDir.WriteFile(p, "a" & vbCrLf & vbCrLf))
        ' Traced: "a" CRLF CRLF loses one CRLF and gains one back, so the file holds exactly what
        ' was passed.
        Assert.Equal("a" & vbCrLf & vbCrLf, File.ReadAllText(p))
        ' Empty text is refused with False.
        Assert.False(FilesAndDir.WriteFile(p, ""))
        ' The Encoding overloads add no CRLF: "Привет", then " мир" and "!" (appended because of
        ' the True) join into exactly the bytes of "Привет мир!".
        Assert.True(FilesAndDir.WriteFile(p, "Привет", Win1251))
        Assert.True(FilesAndDir.WriteFile(p, " мир", Win1251, True))
        Assert.True(FilesAndDir.WriteEncodedFile(p, "!", Win1251, True))
        Assert.Equal(Win1251.GetBytes("Привет мир!"), File.ReadAllBytes(p))
        ' Without the append flag the file is replaced.
        Assert.True(FilesAndDir.WriteEncodedFile(p, "ы", Win1251))
        Assert.Equal(Win1251.GetBytes("ы"), File.ReadAllBytes(p))
        ' ArrayToFile returns what it wrote: each item followed by the separator, the last one
        ' too.
        Assert.Equal("a;b;", FilesAndDir.ArrayToFile(p, {"a", "b"}, ";"))
        Assert.True(FilesAndDir.AppendToFile(p, "c"))
        ' AppendToFile puts CRLF before the new text.
        Assert.Equal("a;b;" & vbCrLf & "c", File.ReadAllText(p))
        ' A file that cannot be read keeps its text and is not rewritten with the appended text alone.
        Dim held As String = MakeFile("held.txt", "old")
        Using h As New FileStream(held, FileMode.Open, FileAccess.Read, FileShare.Write)
            ' The open handle lets others only write, so reading the file fails and the call
            ' throws.
            Assert.Throws(Of Exception)(Sub() FilesAndDir.AppendTextToFile1(held, "new"))
        End Using
        Assert.Equal("old", File.ReadAllText(held))
        FilesAndDir.AppendTextToFile1(held, "new")
        ' Once the file is free, AppendTextToFile1 adds the text and then CRLF, the other way
        ' round from AppendToFile.
        Assert.Equal("oldnew" & vbCrLf, File.ReadAllText(held))
        Dim writer As New Streams
        writer.StringBuilderToFile(New StringBuilder("Привет"), p, Encode.ANSI, CodePage.CYRILLIC_WINDOWS)
        ' The 1251 writer adds no preamble, while the Encoding.Unicode writer puts its preamble
        ' first.
        Assert.Equal(Win1251.GetBytes("Привет"), File.ReadAllBytes(p))
        writer.StringBuilderToFile(New StringBuilder("Привет"), p, Encoding.Unicode)
        Assert.Equal(Encoding.Unicode.GetPreamble().Concat(Encoding.Unicode.GetBytes("Привет")), File.ReadAllBytes(p))
        ' A Nothing builder raises an Exception with the same prefix that FileEncodeDecode passes
        ' on for a missing file.
        Assert.StartsWith("Error in Streams.StringBuilderToFile", Assert.Throws(Of Exception)(Sub() writer.StringBuilderToFile(Nothing, p, Encoding.UTF8)).Message)
    End Sub

    <Fact>
    Public Sub TextIsReplacedSearchedAndComparedInFiles()
        Dim utf8 As String = MakeFile("u.txt", Cyrillic)
        ' The True flag is passed for the UTF-8 file; the text reads back as UTF-8 with the word
        ' replaced.
        FilesAndDir.ReplaceInFile(utf8, "мир", "свет", True)
        Assert.Equal(Cyrillic.Replace("мир", "свет"), File.ReadAllText(utf8))
        Dim ascii As String = MakeFile("a.txt", "plain")
        ' Without the flag the plain file changes too: "plain" loses its "i" and becomes "plan".
        FilesAndDir.ReplaceInFile(ascii, "ai", "a")
        Assert.Equal("plan", File.ReadAllText(ascii))
        ' Streams.ReplaceInFile writes the file back in the code page it was read in.
        Dim cp1251 As String = MakeFile("c.txt", Cyrillic, Win1251)
        Dim streams As New Streams
        streams.ReplaceInFile(cp1251, "мир", "свет", Encode.ANSI, CodePage.CYRILLIC_WINDOWS)
        Assert.Equal(Win1251.GetBytes(Cyrillic.Replace("мир", "свет")), File.ReadAllBytes(cp1251))
        ' The Encoding overload undoes the change, giving back the original bytes.
        streams.ReplaceInFile(cp1251, "свет", "мир", Win1251)
        Assert.Equal(Win1251.GetBytes(Cyrillic), File.ReadAllBytes(cp1251))
        ' The pattern is a regular expression: "св[а-я]т" matches "свет", and "мир" is gone after
        ' the replacement at the top.
        Assert.True(FilesAndDir.SearchInFile(utf8, "св[а-я]т"))
        Assert.False(FilesAndDir.SearchInFile(utf8, "мир"))
        ' The same text with and without a UTF-8 preamble compares equal.
        Assert.True(FilesAndDir.CompareFiles(utf8, MakeFile("bom.txt", Cyrillic.Replace("мир", "свет"), New UTF8Encoding(True))))
        Assert.False(FilesAndDir.CompareFiles(utf8, ascii))
        ' A missing file compares as False without an exception.
        Assert.False(FilesAndDir.CompareFiles(utf8, Path.Combine(dir, "missing.txt")))
    End Sub

    <Fact>
    Public Sub FilesAndFoldersAreCopied()
        Dim src As String = Path.Combine(dir, "src")
        Dim a As String = MakeFile(Path.Combine("src", "a.txt"), "A")
        MakeFile(Path.Combine("src", "skip.log"), "L")
        MakeFile(Path.Combine("src", "sub", "b.txt"), "B")
        ' A file without an extension and a folder with a dot in its name.
        MakeFile(Path.Combine("src", "notes"), "N")
        MakeFile(Path.Combine("src", "v1.0", "c.txt"), "C")
        Dim copy As String = Path.Combine(dir, "copy", "a.txt")
        ' CopyFile creates the missing "copy" folder.
        Assert.True(FilesAndDir.CopyFile(a, copy))
        File.WriteAllText(a, "A2")
        ' A second copy overwrites the target and leaves no ".bak" behind.
        Assert.True(FilesAndDir.CopyFile(a, copy))
        Assert.Equal("A2", File.ReadAllText(copy))
        Assert.False(File.Exists(copy & ".bak"))
        Assert.False(FilesAndDir.CopyFile(Path.Combine(src, "none.txt"), copy))
        ' With the ".txt" filter only a.txt, sub\b.txt and v1.0\c.txt are copied: the dotted
        ' folder is still walked, while "notes" without an extension and skip.log are left out.
        FilesAndDir.CopyDirRecurse(src, Path.Combine(dir, "tree"), ".txt")
        Assert.Equal({"a.txt", "b.txt", "c.txt"}, Names(Directory.GetFiles(Path.Combine(dir, "tree"), "*", SearchOption.AllDirectories)))
        FilesAndDir.CopyDirRecurse(src, Path.Combine(dir, "whole"))
        Assert.Equal({"a.txt", "b.txt", "c.txt", "notes", "skip.log"}, Names(Directory.GetFiles(Path.Combine(dir, "whole"), "*", SearchOption.AllDirectories)))
        ' isOverWrite False copies only the files the destination lacks, in the subfolders too.
        File.WriteAllText(Path.Combine(dir, "whole", "a.txt"), "kept")
        File.WriteAllText(Path.Combine(dir, "whole", "sub", "b.txt"), "kept")
        File.Delete(Path.Combine(dir, "whole", "v1.0", "c.txt"))
        ' Only c.txt was deleted, so it alone is copied back with "C", and both "kept" files stay.
        FilesAndDir.CopyDirRecurse(src, Path.Combine(dir, "whole"), "*", False)
        Assert.Equal("kept", File.ReadAllText(Path.Combine(dir, "whole", "a.txt")))
        Assert.Equal("kept", File.ReadAllText(Path.Combine(dir, "whole", "sub", "b.txt")))
        Assert.Equal("C", File.ReadAllText(Path.Combine(dir, "whole", "v1.0", "c.txt")))
        Dim folders As String = Path.Combine(dir, "folders")
        Directory.CreateDirectory(folders)
        ' The first argument is 0 and the destination ends with a backslash; the result below
        ' shows all five files, subfolders included, copied under it.
        FilesAndDir.CopyFolders(0, New DirectoryInfo(src).GetFileSystemInfos(), folders & "\")
        Assert.Equal({"a.txt", "b.txt", "c.txt", "notes", "skip.log"}, Names(Directory.GetFiles(folders, "*", SearchOption.AllDirectories)))
        Assert.Equal("B", File.ReadAllText(Path.Combine(folders, "sub", "b.txt")))
    End Sub

    <Fact>
    Public Sub FilesAreMovedWholeAlsoThroughAStream()
        Dim data(2599) As Byte
        ' 2600 random bytes from a fixed seed.
        Call New Random(5).NextBytes(data)
        Dim big As String = Path.Combine(dir, "big.bin")
        File.WriteAllBytes(big, data)
        Dim locked As String = Path.Combine(dir, "locked.bin")
        ' The move puts every byte at the target and removes the source.
        Assert.True(FilesAndDir.MoveFileWithLock(big, locked))
        Assert.Equal(data, File.ReadAllBytes(locked))
        Assert.False(File.Exists(big))
        ' WriteStreamToFile returns "" on success and writes exactly the 100 bytes the
        ' MemoryStream covers.
        Assert.Equal("", FilesAndDir.WriteStreamToFile(New MemoryStream(data, 0, 100), big))
        Assert.Equal(data.Take(100), File.ReadAllBytes(big))
        Dim moved As String = Path.Combine(dir, "m", "big.bin")
        ' MoveFile creates the missing "m" folder.
        Assert.True(FilesAndDir.MoveFile(locked, moved))
        Assert.Equal(data, File.ReadAllBytes(moved))
        ' A missing source leaves the destination as it was.
        Assert.False(FilesAndDir.MoveFile(locked, big))
        Assert.Equal(data.Take(100), File.ReadAllBytes(big))
        Dim backup As String = Path.Combine(dir, "bkp")
        ' "bkp" does not exist beforehand, so the call makes it; "m" itself stays, empty.
        Assert.True(FilesAndDir.MoveAllFilesToBackup(Path.Combine(dir, "m"), backup))
        Assert.Equal({"big.bin"}, Names(Directory.GetFiles(backup)))
        Assert.Empty(Directory.GetFiles(Path.Combine(dir, "m")))
    End Sub

    <Fact>
    Public Sub FilesAndFoldersAreDeletedByMaskCountAndName()
        ' The temp path holds "tmp", so only the file names may be matched.
        Dim tmp As String = Path.Combine(dir, "tmpfolder")
        Dim keep As String = MakeFile(Path.Combine("tmpfolder", "keep.txt"), "k")
        MakeFile(Path.Combine("tmpfolder", "a_tmp.txt"), "t")
        Dim deep As String = MakeFile(Path.Combine("tmpfolder", "sub", "b_tmp.txt"), "t")
        ' Without the third argument only the top folder is cleared, so b_tmp.txt in "sub"
        ' survives; True reaches it too.
        FilesAndDir.KillTmpFiles("tmp", tmp)
        Assert.Equal({keep}, Directory.GetFiles(tmp))
        Assert.True(File.Exists(deep))
        FilesAndDir.KillTmpFiles("tmp", tmp, True)
        Assert.Equal({keep}, Directory.GetFiles(tmp, "*", SearchOption.AllDirectories))
        Dim logs As String = Path.Combine(dir, "logs")
        For Each n As String In {"2020-01.log", "2020-03.log", "2020-02.log", "note.txt"}
            MakeFile(Path.Combine("logs", n), n)
        Next
        ' The count 2 leaves two of the three .log files; the one removed, 2020-01.log, is both
        ' the first written and the first by name, and note.txt falls outside the mask.
        Assert.True(FilesAndDir.DeleteOldFiles(logs, "*.log", 2))
        Assert.Equal({"2020-02.log", "2020-03.log", "note.txt"}, Names(Directory.GetFiles(logs)))
        ' The read-only attribute does not stop FileDelete.
        File.SetAttributes(keep, FileAttributes.ReadOnly)
        Assert.True(FilesAndDir.FileDelete(keep))
        Assert.False(File.Exists(keep))
        ' Both levels are made in one call.
        Assert.True(FilesAndDir.CreateDir(Path.Combine(dir, "made", "deep")))
        ' False where a file already holds that path.
        Assert.False(FilesAndDir.CreateDir(Path.Combine(logs, "note.txt")))
        ' False for the folder while it still holds three files; True removes it along with them.
        Assert.False(FilesAndDir.DeleteDir(logs, False))
        Assert.True(FilesAndDir.DeleteDir(logs, True))
        Assert.False(Directory.Exists(logs))
    End Sub

    <Fact>
    Public Sub FilesAndFoldersAreListedRecursivelyAndByExtension()
        ' Three files at the top, two in sub and one in sub\deep.
        For Each n As String In {"a.txt", "b.xml", "c.log", Path.Combine("sub", "d.txt"), Path.Combine("sub", "e.log"), Path.Combine("sub", "deep", "f.xml")}
            MakeFile(n, "x")
        Next
        Dim all As New ArrayList
        ' By default the search recurses, collecting all six paths into the ArrayList.
        Assert.True(FilesAndDir.GetFilesListRecursion(dir, all))
        Assert.Equal(6, all.Count)
        Dim top As New ArrayList
        ' FalseRecursion with "*.txt" gives only the top-level a.txt, as a full path.
        Assert.True(FilesAndDir.GetFilesListRecursion(dir, top, FilesAndDir.IsRecursion.FalseRecursion, "*.txt"))
        Assert.Equal({Path.Combine(dir, "a.txt")}, top.Cast(Of String))
        Dim byExt As New ArrayList
        ' The filter lists extensions separated by spaces; isFullPathOrName False gives bare
        ' names, and d.txt and f.xml show the search goes into subfolders.
        Assert.True(FilesAndDir.GetFilesListByFilter(dir, byExt, filter:=".txt .xml", isFullPathOrName:=False))
        Assert.Equal({"a.txt", "b.xml", "d.txt", "f.xml"}, byExt.Cast(Of String).OrderBy(Function(s) s))
        Dim folders As New ArrayList
        Assert.True(FilesAndDir.GetFoldersListRecursion(dir, folders))
        ' Compared unsorted: the parent comes before its child, and dir itself is not listed.
        Assert.Equal({Path.Combine(dir, "sub"), Path.Combine(dir, "sub", "deep")}, folders.Cast(Of String))
        Dim err As String = ""
        ' A missing folder gives False and a message in errorString.
        Assert.False(FilesAndDir.GetFoldersListRecursion(Path.Combine(dir, "none"), folders, errorString:=err))
        Assert.NotEqual("", err)
    End Sub

    <Fact>
    Public Sub FileStatusSizeAndExtensionFilterAreReported()
        ' "12345" is 5 bytes in UTF-8.
        Dim p As String = MakeFile("s.txt", "12345")
        Assert.True(FilesAndDir.GetStatusFile(p))
        Assert.True(FilesAndDir.GetStatusFile(p, True))
        Assert.Equal(5L, FilesAndDir.GetFileSize(p))
        ' While this handle holds the file with FileShare.None, GetStatusFile gives False with a
        ' message, and a second open returns Nothing rather than throwing.
        Using held As FileStream = FilesAndDir.OpenFileWithParameters(p, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Dim response As String = ""
            Assert.False(FilesAndDir.GetStatusFile(p, False, response))
            Assert.NotEqual("", response)
            Assert.Null(FilesAndDir.OpenFileWithParameters(p, FileMode.Open, FileAccess.Read, FileShare.Read))
        End Using
        Assert.False(FilesAndDir.GetStatusFile(Path.Combine(dir, "none.txt")))
        ' A missing file has size 0, not an exception.
        Assert.Equal(0L, FilesAndDir.GetFileSize(Path.Combine(dir, "none.txt")))
        ' The same name and filter give True with the third argument True and False with it False;
        ' README has no extension, so ".*" does not take it.
        Assert.True(FilesAndDir.AcceptFile("Report.TXT", ".txt .x*", True))
        Assert.False(FilesAndDir.AcceptFile("Report.TXT", ".txt .x*", False))
        Assert.False(FilesAndDir.AcceptFile("README", ".*", True))
    End Sub

    <Fact>
    Public Sub PathHelpersBuildParentRelativeRootAndSafeNames()
        ' The name of the folder that directly holds the file.
        Assert.Equal("b", FilesAndDir.GetParentDirectoryName(Path.Combine(dir, "a", "b", "f.txt")))
        Dim root As String = "C:\site"
        ' Traced: from C:\site\a\b two steps up reach C:\site, then img/x.png follows, joined with
        ' forward slashes.
        Assert.Equal("../../img/x.png", FilesAndDir.GetRelativePathFromCurrentFile("C:\site\a\b\page.htm", "C:\site\img\x.png", root))
        ' The same file gives "", and a target on another drive comes back unchanged.
        Assert.Equal("", FilesAndDir.GetRelativePathFromCurrentFile("C:\site\x.htm", "C:\site\x.htm", root))
        Assert.Equal("D:\y.png", FilesAndDir.GetRelativePathFromCurrentFile("C:\site\x.htm", "D:\y.png", root))
        ' Two steps up from C:\a\b\ leave "C:" with no trailing backslash; a third step goes past
        ' the drive and gives "".
        Assert.Equal("C:", FilesAndDir.BackToRoot("C:\a\b\", 2))
        Assert.Equal("", FilesAndDir.BackToRoot("C:\a\b\", 3))
        ' Doubled trailing backslashes shrink to one.
        Assert.Equal("C:\x\", FilesAndDir.AppendTerminalBackSlash("C:\x\\"))
        ' ':', ',' and '?' are dropped, so "a:b,c?.txt" becomes "abc.txt".
        Assert.Equal("abc.txt", FilesAndDir.GetSafeFileName("a:b,c?.txt"))
        Assert.False(FilesAndDir.IsBadFileName("good.txt"))
        Assert.True(FilesAndDir.IsBadFileName("a/b.txt"))
    End Sub

    <Fact>
    Public Sub EnvironmentRegistryAndCultureValuesAreRead()
        ' The GUID suffix keeps the name apart from real variables; the Finally deletes it by
        ' setting Nothing.
        Dim name As String = "SYSALIX_F8_" & Guid.NewGuid().ToString("N")
        Environment.SetEnvironmentVariable(name, "value")
        Try
            Dim all As String = "Environment:" & vbCrLf
            ' The value is returned and also added to the ByRef text as "name = value" between
            ' CRLFs.
            Assert.Equal("value", FilesAndDir.GetEnvironmentInfo(name, all))
            Assert.Contains(vbCrLf & name & " = value" & vbCrLf, all)
        Finally
            Environment.SetEnvironmentVariable(name, Nothing)
        End Try
        ' The USERPROFILE fallback is checked only on a system without APPDATA.
        If Environment.GetEnvironmentVariable("APPDATA") Is Nothing Then
            Assert.Equal(Environment.GetEnvironmentVariable("USERPROFILE") & "\Application Data", FilesAndDir.GetEnvironmentInfo("APPDATA"))
        End If
        ' GetTemplatePath reads TemplatePath under HKLM SOFTWARE plus the given name; writing
        ' there needs administrator rights.
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\" & name)
            key.SetValue("TemplatePath", dir)
        End Using
        Try
            Assert.Equal(dir, FilesAndDir.GetTemplatePath(name))
        Finally
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\" & name)
        End Try
        Assert.Equal(Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator, FilesAndDir.GetCurrentCultureInfo("CurrencyDecimalSeparator"))
        ' The result expected for NumberGroupSeparator is "".
        Assert.Equal("", FilesAndDir.GetCurrentCultureInfo("NumberGroupSeparator"))
    End Sub

    <Fact>
    Public Sub EmbeddedResourcesAreFoundByShortNameAndReturnedByExtension()
        ' The library itself embeds only its forms' .resources, which come back as a stream.
        Dim library As String = GetType(FilesAndDir).Assembly.Location
        ' The short name is enough to find the resource; the Object result is cast to Stream and
        ' must not be empty.
        Using s As Stream = CType(FilesAndDir.GetEmbeddedResource(library, "ErrorForm.resources"), Stream)
            Assert.True(s.Length > 0)
        End Using
        Assert.Null(FilesAndDir.GetEmbeddedResource(library, "none.xml"))
        ' A program's assembly that embeds an xml and a text file.
        Dim builder As AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName("ResHost"), AssemblyBuilderAccess.Save, dir)
        Dim module1 As ModuleBuilder = builder.DefineDynamicModule("ResHost", "ResHost.dll")
        module1.DefineManifestResource("App.Resources.Settings.xml", New MemoryStream(Encoding.UTF8.GetBytes("<s v=""1""/>")), ResourceAttributes.Public)
        module1.DefineManifestResource("App.Resources.Note.txt", New MemoryStream(Win1251.GetBytes("Привет")), ResourceAttributes.Public)
        builder.Save("ResHost.dll")
        Dim host As String = Path.Combine(dir, "ResHost.dll")
        ' "Settings.xml" finds "App.Resources.Settings.xml", and an .xml resource comes back as an
        ' XmlDocument.
        Assert.Equal("1", CType(FilesAndDir.GetEmbeddedResource(host, "Settings.xml"), XmlDocument).DocumentElement.GetAttribute("v"))
        ' A .txt resource is decoded with the given Encoding and returned as a string.
        Assert.Equal("Привет", FilesAndDir.GetEmbeddedResource(host, "Note.txt", Win1251))
        ' A missing assembly throws, whereas a missing resource in a real one gives Nothing.
        Assert.Throws(Of Exception)(Function() FilesAndDir.GetEmbeddedResource(Path.Combine(dir, "none.dll"), "Note.txt"))
    End Sub

    <Fact>
    Public Sub ObjectsAreDeserialisedFromXmlSoapAndBinary()
        ' The Cyrillic name checks that non-ASCII text survives each format.
        Dim item As New Item With {.Name = "Иван", .Count = 3}
        Dim xmlText As New StringWriter
        Call New XmlSerializer(GetType(Item)).Serialize(xmlText, item)
        Assert.Equal("Иван", CType(SysaLix.Common.XML.Deserialize.XmlFile(MakeFile("item.xml", xmlText.ToString()), GetType(Item)), Item).Name)
        Assert.Equal(3, CType(SysaLix.Common.XML.Deserialize.XmlString(xmlText.ToString(), GetType(Item)), Item).Count)
        Dim soap As New MemoryStream
        Call New SoapFormatter().Serialize(soap, item)
        Assert.Equal("Иван", CType(SysaLix.Common.XML.Deserialize.SoapArray(soap.ToArray()), Item).Name)
        ' The text is made from the SOAP bytes with Encoding.Default, and SoapString must read the
        ' same object back from it.
        Assert.Equal("Иван", CType(SysaLix.Common.XML.Deserialize.SoapString(Encoding.Default.GetString(soap.ToArray())), Item).Name)
        File.WriteAllBytes(Path.Combine(dir, "item.soap"), soap.ToArray())
        Assert.Equal(3, CType(SysaLix.Common.XML.Deserialize.SoapFile(Path.Combine(dir, "item.soap")), Item).Count)
        Dim binary As New MemoryStream
        Call New BinaryFormatter().Serialize(binary, item)
        File.WriteAllBytes(Path.Combine(dir, "item.bin"), binary.ToArray())
        ' BinaryFile and BinaryArray read the same BinaryFormatter bytes, one from a file and one
        ' from memory.
        Assert.Equal("Иван", CType(SysaLix.Common.XML.Deserialize.BinaryFile(Path.Combine(dir, "item.bin")), Item).Name)
        Assert.Equal(3, CType(SysaLix.Common.XML.Deserialize.BinaryArray(binary.ToArray()), Item).Count)
    End Sub
End Class
