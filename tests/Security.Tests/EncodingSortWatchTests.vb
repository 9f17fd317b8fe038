Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports SysaLix.Common
Imports SysaLix.Common.Coding
Imports SysaLix.Common.FileSystemWatcher
Imports Xunit

Public Class EncodingSortWatchTests
    Implements IDisposable

    ''' <summary>
    ''' The GUID in "N" format adds 32 hex digits without hyphens, so each test instance gets a
    ''' folder name of its own.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "esw-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        ' Each test starts with its own empty folder, and Dispose removes it with everything the
        ' test left in it.
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub TextAndFilesAreConvertedBetweenCodePages()
        ' The converter instance carries state from one call to the next, so the order of the
        ' calls below matters.
        Dim converter As New Converter
        Assert.Equal("Привет", converter.ConvertTextEncoding("Привет"))
        Assert.Equal("Привет", converter.ConvertTextEncoding("Привет", Encoding.UTF8, Encoding.GetEncoding(1251)))
        ' Characters the target page cannot hold become "?", and a later call keeps the last pair.
        Assert.Equal("Ж?", converter.ConvertTextEncoding("Жé", Encode.ANSI, CodePage.CYRILLIC_KOI8_R, Encode.ANSI, CodePage.CYRILLIC_DOS))
        Assert.Equal("?", converter.ConvertTextEncoding("é"))
        ' TextConverter takes the text's bytes in the system code page, so only ASCII passes unchanged on any system.
        Assert.Equal("Privet 1", Converter.TextConverter("Privet 1", CodePage.CYRILLIC_WINDOWS, CodePage.CYRILLIC_KOI8_R))
        Dim source As String = Path.Combine(dir, "1251.txt"), target As String = Path.Combine(dir, "koi8.txt")
        File.WriteAllText(source, "Привет", Encoding.GetEncoding(1251))
        Assert.Equal("Привет", Converter.FileEncodeDecode(source, target, Encode.ANSI, CodePage.CYRILLIC_WINDOWS, Encode.ANSI, CodePage.CYRILLIC_KOI8_R))
        ' Checking the raw bytes against code page 20866 shows the target file was really
        ' re-encoded, which the returned string alone cannot show.
        Assert.Equal(Encoding.GetEncoding(20866).GetBytes("Привет"), File.ReadAllBytes(target))
        ' A missing source gives the error that StringBuilderToFile builds.
        Assert.Contains("Error in Streams.StringBuilderToFile", Assert.Throws(Of Exception)(Function() Converter.FileEncodeDecode(Path.Combine(dir, "none.txt"), target, Encode.ANSI, CodePage.CYRILLIC_WINDOWS, Encode.ANSI, CodePage.CYRILLIC_KOI8_R)).Message)
        ' GetEncodingIs with Encode.ANSI turns the CodePage member into the matching Encoding;
        ' DEFAULT gives 1252 under ANSI.
        Assert.Equal(866, Converter.GetEncodingIs(Encode.ANSI, CodePage.CYRILLIC_DOS).CodePage)
        Assert.Equal(1252, Converter.GetEncodingIs(Encode.ANSI, CodePage.DEFAULT).CodePage)
        ' Assert.Same checks the very instance: UTF8 gives the shared Encoding.UTF8, and an Encode
        ' value outside the enum (99) falls back to the shared Encoding.Default.
        Assert.Same(Encoding.UTF8, Converter.GetEncodingIs(Encode.UTF8, CodePage.DEFAULT))
        Assert.Same(Encoding.Default, Converter.GetEncodingIs(CType(99, Encode), CodePage.DEFAULT))
        ' MyCodePageIs takes either the code page number as text or the member name, and gives
        ' WESTERN_EUROPEAN_WINDOWS for anything else.
        Assert.Equal(CodePage.CYRILLIC_KOI8_R, Converter.MyCodePageIs("20866"))
        Assert.Equal(CodePage.CYRILLIC_WINDOWS, Converter.MyCodePageIs("CYRILLIC_WINDOWS"))
        Assert.Equal(CodePage.WESTERN_EUROPEAN_WINDOWS, Converter.MyCodePageIs("unknown"))
    End Sub

    <Fact>
    Public Sub EverySortRoutineOrdersItsArray()
        ' The four routines share the Action(Of Integer()) shape and sort in place, so the loop
        ' checks the array it passed in rather than a result.
        Dim sorters As Action(Of Integer())() = {AddressOf Sort.BinarySort, AddressOf Sort.BubbleSort, AddressOf Sort.QuickSort, AddressOf Sort.MergeSort}
        For Each sorter As Action(Of Integer()) In sorters
            ' A fresh array for each routine, with a repeated 2, so both equal values must
            ' survive.
            Dim numbers As Integer() = {7, 2, 9, 1, 5, 2, 8}
            sorter(numbers)
            Assert.Equal({1, 2, 2, 5, 7, 8, 9}, numbers)
            ' Empty and one-element arrays only need to pass without an exception.
            sorter(New Integer() {})
            sorter({4})
        Next
        Dim part As Integer() = {9, 3, 1, 0}
        ' The range is inclusive: indices 0 to 2 hold 9, 3, 1 and become 1, 3, 9, while the 0 at
        ' index 3 stays put, so the third argument is a last index and not a count.
        Sort.BubbleSort(part, 0, 2)
        Assert.Equal({1, 3, 9, 0}, part)
        Dim words As String() = {"pear", "apple", "fig"}
        Sort.BubbleSort(words)
        Assert.Equal({"apple", "fig", "pear"}, words)
        Dim wordPart As String() = {"c", "b", "a"}
        Sort.BubbleSort(wordPart, 1, 2)
        Assert.Equal({"c", "a", "b"}, wordPart)
        Dim rows As String() = {"b|2", "c|3", "a|1"}
        ' Each row is keyed by the text before "|" and ordered as the key list orders the keys.
        Assert.True(Sort.SortByList(rows, {"a", "b", "c"}))
        Assert.Equal({"a|1", "b|2", "c|3"}, rows)
        ' A key that ends another key, and a key listed twice, leave placed entries in place.
        rows = {"ba|1", "b|2", "a|3"}
        ' Traced: "a|3" goes first and "ba|1" second; "b|2" has no key in the list and ends up
        ' last.
        Assert.True(Sort.SortByList(rows, {"a", "ba"}))
        Assert.Equal({"a|3", "ba|1", "b|2"}, rows)
        rows = {"a|1", "b|2", "a|3"}
        ' The expected order equals the input: "a|1", then "b|2", then "a|3" for the second listed
        ' "a".
        Assert.True(Sort.SortByList(rows, {"a", "b", "a"}))
        Assert.Equal({"a|1", "b|2", "a|3"}, rows)
    End Sub

    <Fact>
    Public Sub WatcherReportsAFileCreatedInItsFolder()
        ' The watcher raises its event on its own thread, so messages pass through a
        ' BlockingCollection and the test waits on TryTake.
        Dim messages As New BlockingCollection(Of String)
        Dim watcher As New Watcher
        AddHandler watcher.FolderFileChanged, Sub(m) messages.Add(m)
        ' With the same flags, a folder that does not exist gives False and the real one True.
        Assert.False(watcher.StartWatcher(Path.Combine(dir, "none"), False, False, False, False, True, False, True, False, False))
        Assert.True(watcher.StartWatcher(dir, False, False, False, False, True, False, True, False, False))
        Try
            Dim created As String = Path.Combine(dir, "new.txt")
            ' Writing one file can bring several messages, so the loop skips them until the
            ' "Created" one for this path arrives, waiting up to 10 seconds each time.
            File.WriteAllText(created, "x")
            Dim message As String = Nothing
            Do
                Assert.True(messages.TryTake(message, 10000), "no event for " & created)
            Loop Until message.StartsWith("Created: |" & created & "|")
        Finally
            ' StopWatcher sits in Finally so the watcher stops even when an assert fails.
            watcher.StopWatcher()
        End Try
        ' A handler that fails on a rename or an error is told the error, and nothing is thrown back
        ' onto the watcher's thread.
        Dim failing As New Watcher
        Dim told As New List(Of String)
        AddHandler failing.FolderFileChanged, Sub(m)
                                                  told.Add(m)
                                                  ' Throwing on odd counts: message 1 (the rename)
                                                  ' throws, message 2 reports that exception, message
                                                  ' 3 (the error) throws and message 4 reports it,
                                                  ' giving the four checked below.
                                                  If told.Count Mod 2 = 1 Then Throw New InvalidOperationException("handler")
                                              End Sub
        GetType(Watcher).GetMethod("FileRenamed", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(failing, {failing, New RenamedEventArgs(WatcherChangeTypes.Renamed, dir, "b.txt", "a.txt")})
        GetType(Watcher).GetMethod("FileError", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(failing, {failing, New ErrorEventArgs(New IOException("lost"))})
        Assert.Equal(4, told.Count)
        ' A rename message holds the new full path, then "//OldName=" and the old name, between
        ' bars.
        Assert.StartsWith("Renamed: |" & Path.Combine(dir, "b.txt") & "//OldName=a.txt|", told(0))
        Assert.Contains("handler", told(1))
        ' An error message starts with the exception's own message.
        Assert.StartsWith("lost|", told(2))
    End Sub

    <Fact>
    Public Sub FilesAreMovedSafelyUnlessTheSourceIsHeld()
        Dim data(1499) As Byte
        ' 1500 random bytes from a fixed seed, so the content is the same on every run.
        Call New Random(3).NextBytes(data)
        Dim source As String = Path.Combine(dir, "src.bin"), target As String = Path.Combine(dir, "dst.bin")
        File.WriteAllBytes(source, data)
        Assert.True(New Watcher().MoveSafeFile(source, target))
        Assert.Equal(data, File.ReadAllBytes(target))
        Assert.False(File.Exists(source))
        ' With the source already moved away, a second move gives False.
        Assert.False(New Watcher().MoveSafeFile(source, target))
        File.WriteAllBytes(source, data)
        ' While this handle holds the source with only read sharing, MoveSafeFileRepeat gives
        ' False; once the Using block closes it, the same call succeeds.
        Using held As New FileStream(source, FileMode.Open, FileAccess.Read, FileShare.Read)
            Assert.False(Watcher.MoveSafeFileRepeat(source, Path.Combine(dir, "again.bin")))
        End Using
        Assert.True(Watcher.MoveSafeFileRepeat(source, Path.Combine(dir, "again.bin")))
        Assert.Equal(data, File.ReadAllBytes(Path.Combine(dir, "again.bin")))
    End Sub
End Class
