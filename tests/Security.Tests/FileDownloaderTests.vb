Imports System.IO
Imports System.Net
Imports System.Threading
Imports Update
Imports Xunit

''' <summary>
''' U1: Update's FileDownloader against an HttpListener on 127.0.0.1 that serves a few files.
''' </summary>
Public Class FileDownloaderTests
    Implements IDisposable

    ''' <summary>
    ''' Serves the files in _files over HTTP on a loopback port, one request at a time through
    ''' Serve.
    ''' </summary>
    Private ReadOnly _listener As New HttpListener
    Private ReadOnly _url As String
    ''' <summary>
    ''' The folder is only a name until something writes into it, which is why Dispose checks that
    ''' it exists.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Keys are URL paths as Serve reads them from AbsolutePath; slow.bin is a million zero bytes,
    ''' sent slowly enough to be stopped midway.
    ''' </summary>
    Private ReadOnly _files As New Dictionary(Of String, Byte()) From {
        {"/one.bin", MakeBytes(200000)}, {"/two.bin", MakeBytes(3000)}, {"/slow.bin", New Byte(999999) {}}}

    Public Sub New()
        ' Port 0 lets the system pick a free port; the TcpListener is stopped at once so
        ' HttpListener can take that port.
        Dim free As New Sockets.TcpListener(IPAddress.Loopback, 0)
        free.Start()
        ' HttpListener prefixes must end in "/", and the same text is the base of every file URL.
        _url = "http://127.0.0.1:" & CType(free.LocalEndpoint, IPEndPoint).Port & "/"
        free.Stop()
        _listener.Prefixes.Add(_url)
        _listener.Start()
        ' One BeginGetContext starts the chain; each Serve call asks for the next request.
        _listener.BeginGetContext(AddressOf Serve, Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener makes the pending EndGetContext throw, and Serve then returns,
        ' ending the chain.
        _listener.Close()
        If Directory.Exists(_dir) Then Directory.Delete(_dir, True)
    End Sub

    Private Shared Function MakeBytes(ByVal count As Integer) As Byte()
        Dim bytes(count - 1) As Byte
        ' Seeding with the length gives each file its own fixed content.
        Call New Random(count).NextBytes(bytes)
        Return bytes
    End Function

    ''' <summary>
    ''' Answers 404 for an unknown path; slow.bin comes in small pieces with pauses.
    ''' </summary>
    Private Sub Serve(ByVal result As IAsyncResult)
        Dim context As HttpListenerContext
        Try
            context = _listener.EndGetContext(result)
            ' Asking for the next request before writing this response lets another request be
            ' accepted while a slow one is still being sent.
            _listener.BeginGetContext(AddressOf Serve, Nothing)
        Catch ex As Exception
            Return
        End Try
        Dim urlPath As String = context.Request.Url.AbsolutePath
        Try
            If Not _files.ContainsKey(urlPath) Then
                context.Response.StatusCode = 404
            Else
                ' The length is set before the body so the client learns the size, and a HEAD
                ' request gets the length with no body.
                context.Response.ContentLength64 = _files(urlPath).Length
                If context.Request.HttpMethod <> "HEAD" Then
                    ' In 4096-byte pieces slow.bin takes 245 writes (244 full plus 576 bytes); at
                    ' 20 ms each that is about 4.9 seconds.
                    For offset As Integer = 0 To _files(urlPath).Length - 1 Step 4096
                        context.Response.OutputStream.Write(_files(urlPath), offset, Math.Min(4096, _files(urlPath).Length - offset))
                        If urlPath = "/slow.bin" Then Thread.Sleep(20)
                    Next
                End If
            End If
            context.Response.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' One FileInfo per name under the server URL, each saved into _dir.
    ''' </summary>
    Private Function NewDownloader(ByVal ParamArray names() As String) As FileDownloader
        Dim downloader As New FileDownloader
        downloader.LocalDirectory = _dir
        For Each name As String In names
            downloader.Files.Add(New FileDownloader.FileInfo(_url & name))
        Next
        Return downloader
    End Function

    ''' <summary>
    ''' A window's thread that is busy: Send runs at once, Post never runs.
    ''' </summary>
    Private Class BusyWindowContext
        Inherits SynchronizationContext
        ''' <summary>
        ''' Send is not overridden, so the base SynchronizationContext runs it synchronously on the
        ''' calling thread.
        ''' </summary>
        Public Overrides Sub Post(ByVal d As SendOrPostCallback, ByVal state As Object)
        End Sub
    End Class

    ''' <summary>
    ''' Starts on the given SynchronizationContext (none by default, so the events come in order on
    ''' the download thread); calls whileRunning after the first progress and waits for Completed or Canceled.
    ''' </summary>
    Private Shared Sub Run(ByVal downloader As FileDownloader, Optional ByVal whileRunning As Action = Nothing, Optional ByVal context As SynchronizationContext = Nothing)
        Dim progressed As New ManualResetEvent(False)
        Dim ended As New ManualResetEvent(False)
        ' The handlers go on before Start so neither the first progress nor the end is missed.
        AddHandler downloader.ProgressChanged, Sub(s, e) progressed.Set()
        AddHandler downloader.Completed, Sub(s, e) ended.Set()
        AddHandler downloader.Canceled, Sub(s, e) ended.Set()
        Dim previous As SynchronizationContext = SynchronizationContext.Current
        ' The given context is current only while Start runs; Finally puts back the test thread's
        ' own.
        SynchronizationContext.SetSynchronizationContext(context)
        Try
            downloader.Start()
        Finally
            SynchronizationContext.SetSynchronizationContext(previous)
        End Try
        If whileRunning IsNot Nothing Then
            ' The 30-second waits turn a hang into a failed assert.
            Assert.True(progressed.WaitOne(30000))
            whileRunning()
        End If
        Assert.True(ended.WaitOne(30000))
    End Sub

    <Fact>
    Public Sub DownloadsAllFilesWithProgressAndCompletesOnce()
        Dim downloader As FileDownloader = NewDownloader("one.bin", "two.bin")
        Dim completed, filePercentage, totalPercentage As Integer
        AddHandler downloader.ProgressChanged, Sub(s, e)
                                                   ' Progress fires many times, so only the highest
                                                   ' percentage seen is kept.
                                                   filePercentage = Math.Max(filePercentage, downloader.CurrentFilePercentage)
                                                   totalPercentage = Math.Max(totalPercentage, downloader.TotalPercentage)
                                               End Sub
        AddHandler downloader.Completed, Sub(s, e) completed += 1
        Dim started As String = ""
        AddHandler downloader.FileDownloadStarted, Sub(s, e) started &= downloader.CurrentFile.Name & ":" & downloader.CurrentFileSize & " "

        ' The window handles each event before the download goes on, while the state it reads holds.
        Run(downloader, context:=New BusyWindowContext)

        ' The names come in order, and each size matches the server's length at the moment that
        ' file starts.
        Assert.Equal("one.bin:200000 two.bin:3000 ", started)

        Assert.Equal(1, completed)
        Assert.Equal("", downloader.ErrorString)
        Assert.Equal(_files("/one.bin"), File.ReadAllBytes(Path.Combine(_dir, "one.bin")))
        Assert.Equal(_files("/two.bin"), File.ReadAllBytes(Path.Combine(_dir, "two.bin")))
        ' Size here equals the first file's length, 200000.
        Assert.Equal(CLng(_files("/one.bin").Length), downloader.Size)
        Assert.Equal(100, filePercentage)
        Assert.Equal(100, totalPercentage)
        Assert.False(downloader.IsBusy)
    End Sub

    <Fact>
    Public Sub NotFoundLeavesErrorString()
        Dim downloader As FileDownloader = NewDownloader("missing.bin")

        ' Run returning at all shows that a 404 still ends with Completed or Canceled.
        Run(downloader)

        Assert.Contains("missing.bin", downloader.ErrorString)
        Assert.Equal(0L, downloader.Size)
    End Sub

    <Fact>
    Public Sub StopCancelsAndDeletesThePartialFile()
        Dim downloader As FileDownloader = NewDownloader("slow.bin")
        Dim events As String = ""
        AddHandler downloader.CancelRequested, Sub(s, e) events &= "CancelRequested "
        AddHandler downloader.Canceled, Sub(s, e) events &= "Canceled "
        AddHandler downloader.Completed, Sub(s, e) events &= "Completed "

        ' Stop runs on the test thread after the first progress, while slow.bin is still arriving.
        Run(downloader, AddressOf downloader.Stop)

        ' CancelRequested comes before Canceled, and Completed never fires.
        Assert.Equal("CancelRequested Canceled ", events)
        Assert.False(File.Exists(Path.Combine(_dir, "slow.bin")))
    End Sub

    <Fact>
    Public Sub FormatSizeBinaryUsesUnitsOf1024()
        Assert.Equal("1023 B", FileDownloader.FormatSizeBinary(1023))
        ' 1536 is 1.5 × 1024; the expected text uses ToString so the decimal separator follows the
        ' current culture.
        Assert.Equal((1.5).ToString() & " KiB", FileDownloader.FormatSizeBinary(1536))
        ' The leading 5L keeps the product in Long, since 5 × 1024³ would overflow Integer.
        Assert.Equal("5 GiB", FileDownloader.FormatSizeBinary(5L * 1024 * 1024 * 1024))
    End Sub
End Class
