''' <summary>
''' Downloads a list of files into LocalDirectory on a background thread. The events are sent to
''' the SynchronizationContext of the thread that called Start (the window's thread), which handles
''' each one while the state it reports holds; where that thread has none, they are raised on the
''' download thread.
''' </summary>
Public Class FileDownloader

    ''' <summary>
    ''' A file to download: Path is its URL, Name the part after the last "/".
    ''' </summary>
    Public Class FileInfo
        Public ReadOnly Path As String
        Public ReadOnly Name As String

        Public Sub New(ByVal url As String)
            Path = url
            Name = url.Substring(url.LastIndexOf("/"c) + 1)
        End Sub
    End Class

    Public Event StateChanged(ByVal sender As Object, ByVal e As EventArgs)
    Public Event CalculatingFileSize(ByVal sender As Object, ByVal fileNr As Integer)
    Public Event ProgressChanged(ByVal sender As Object, ByVal e As EventArgs)
    Public Event FileDownloadAttempting(ByVal sender As Object, ByVal e As EventArgs)
    Public Event FileDownloadStarted(ByVal sender As Object, ByVal e As EventArgs)
    Public Event Completed(ByVal sender As Object, ByVal e As EventArgs)
    Public Event CancelRequested(ByVal sender As Object, ByVal e As EventArgs)
    Public Event DeletingFilesAfterCancel(ByVal sender As Object, ByVal e As EventArgs)
    Public Event Canceled(ByVal sender As Object, ByVal e As EventArgs)

    Public ReadOnly Files As New List(Of FileInfo)
    Public LocalDirectory As String = ""
    ''' <summary>
    ''' When True, the sizes of all files are asked first, so the total progress can be shown.
    ''' </summary>
    Public SupportsProgress As Boolean = True
    Public DeleteCompletedFilesAfterCancel As Boolean = False

    Private _context As System.Threading.SynchronizationContext
    Private ReadOnly _resume As New System.Threading.ManualResetEvent(True)
    Private ReadOnly _watch As New Stopwatch
    Private _isBusy, _isPaused, _isCanceled As Boolean
    Private _currentFile As FileInfo
    Private _currentFileSize, _currentFileProgress, _totalSize, _totalProgress, _size As Long
    Private _errorString As String = ""

    Public ReadOnly Property IsBusy() As Boolean
        Get
            Return _isBusy
        End Get
    End Property

    Public ReadOnly Property CanStart() As Boolean
        Get
            Return Not _isBusy
        End Get
    End Property

    Public ReadOnly Property CanStop() As Boolean
        Get
            Return _isBusy AndAlso Not _isCanceled
        End Get
    End Property

    Public ReadOnly Property CanPause() As Boolean
        Get
            Return CanStop AndAlso Not _isPaused
        End Get
    End Property

    Public ReadOnly Property CanResume() As Boolean
        Get
            Return CanStop AndAlso _isPaused
        End Get
    End Property

    Public ReadOnly Property CurrentFile() As FileInfo
        Get
            Return _currentFile
        End Get
    End Property

    ''' <summary>
    ''' Size of the current file as the server gave it, -1 when it gave none.
    ''' </summary>
    Public ReadOnly Property CurrentFileSize() As Long
        Get
            Return _currentFileSize
        End Get
    End Property

    Public ReadOnly Property CurrentFileProgress() As Long
        Get
            Return _currentFileProgress
        End Get
    End Property

    Public ReadOnly Property CurrentFilePercentage() As Integer
        Get
            If _currentFileSize <= 0 Then Return 0
            Return CInt(_currentFileProgress * 100 \ _currentFileSize)
        End Get
    End Property

    ''' <summary>
    ''' Bytes a second of the current file; time spent paused is not counted.
    ''' </summary>
    Public ReadOnly Property DownloadSpeed() As Double
        Get
            If _watch.Elapsed.TotalSeconds = 0 Then Return 0
            Return _currentFileProgress / _watch.Elapsed.TotalSeconds
        End Get
    End Property

    ''' <summary>
    ''' Sum of the sizes of all files; only counted when SupportsProgress is True.
    ''' </summary>
    Public ReadOnly Property TotalSize() As Long
        Get
            Return _totalSize
        End Get
    End Property

    Public ReadOnly Property TotalProgress() As Long
        Get
            Return _totalProgress
        End Get
    End Property

    Public ReadOnly Property TotalPercentage() As Integer
        Get
            If _totalSize <= 0 Then Return 0
            Return CInt(_totalProgress * 100 \ _totalSize)
        End Get
    End Property

    ''' <summary>
    ''' Size of the first file as the server gave it (or as received, where it gave none); 0 until
    ''' it is downloaded. The saved first file is checked against it.
    ''' </summary>
    Public ReadOnly Property Size() As Long
        Get
            Return _size
        End Get
    End Property

    ''' <summary>
    ''' The URL and message of the error that ended the last download, "" when there was none.
    ''' </summary>
    Public ReadOnly Property ErrorString() As String
        Get
            Return _errorString
        End Get
    End Property

    ''' <summary>
    ''' Gives a size in bytes with units of 1024, e.g. 1536 gives "1.5 KiB".
    ''' </summary>
    Public Shared Function FormatSizeBinary(ByVal bytes As Long) As String
        Dim units() As String = {"B", "KiB", "MiB", "GiB", "TiB"}
        Dim value As Double = bytes
        Dim unit As Integer = 0
        Do While Math.Abs(value) >= 1024 AndAlso unit < units.Length - 1
            value /= 1024
            unit += 1
        Loop
        Return value.ToString("0.##") & " " & units(unit)
    End Function

    Public Sub Start()
        If _isBusy Then Return
        _context = System.Threading.SynchronizationContext.Current
        _isBusy = True
        _isPaused = False
        _isCanceled = False
        _resume.Set()
        _currentFile = Nothing
        _currentFileSize = 0
        _currentFileProgress = 0
        _totalSize = 0
        _totalProgress = 0
        _size = 0
        _errorString = ""
        RaiseEvent StateChanged(Me, EventArgs.Empty)

        Dim worker As New System.Threading.Thread(AddressOf Download)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Public Sub Pause()
        If Not CanPause Then Return
        _isPaused = True
        _resume.Reset()
        _watch.Stop()
        RaiseEvent StateChanged(Me, EventArgs.Empty)
    End Sub

    Public Sub [Resume]()
        If Not CanResume Then Return
        _isPaused = False
        _watch.Start()
        _resume.Set()
        RaiseEvent StateChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Asks the download to end; the partial file is deleted and Canceled follows.
    ''' </summary>
    Public Sub [Stop]()
        If Not CanStop Then Return
        RaiseEvent CancelRequested(Me, EventArgs.Empty)
        _isCanceled = True
        _isPaused = False
        _resume.Set()
        RaiseEvent StateChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub Download()
        Dim done As New List(Of String)
        Dim target As String = ""
        Try
            If SupportsProgress Then
                For i As Integer = 0 To Files.Count - 1
                    If _isCanceled Then Exit For
                    _currentFile = Files(i)
                    Dim fileNr As Integer = i + 1
                    Raise(Sub() RaiseEvent CalculatingFileSize(Me, fileNr))
                    Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(Files(i).Path)
                    request.Method = "HEAD"
                    Using response As System.Net.WebResponse = request.GetResponse()
                        If response.ContentLength > 0 Then _totalSize += response.ContentLength
                    End Using
                Next
            End If

            System.IO.Directory.CreateDirectory(LocalDirectory)
            For i As Integer = 0 To Files.Count - 1
                If _isCanceled Then Exit For
                _currentFile = Files(i)
                _currentFileSize = 0
                _currentFileProgress = 0
                Raise(Sub() RaiseEvent FileDownloadAttempting(Me, EventArgs.Empty))
                target = System.IO.Path.Combine(LocalDirectory, _currentFile.Name)

                Using response As System.Net.WebResponse = System.Net.WebRequest.Create(_currentFile.Path).GetResponse(), _
                      input As System.IO.Stream = response.GetResponseStream(), _
                      output As New System.IO.FileStream(target, System.IO.FileMode.Create)
                    _currentFileSize = response.ContentLength
                    _watch.Reset()
                    _watch.Start()
                    Raise(Sub() RaiseEvent FileDownloadStarted(Me, EventArgs.Empty))

                    Dim buffer(8191) As Byte
                    Dim count As Integer = input.Read(buffer, 0, buffer.Length)
                    Do While count > 0
                        output.Write(buffer, 0, count)
                        _currentFileProgress += count
                        _totalProgress += count
                        Raise(Sub() RaiseEvent ProgressChanged(Me, EventArgs.Empty))
                        _resume.WaitOne()
                        If _isCanceled Then Exit Do
                        count = input.Read(buffer, 0, buffer.Length)
                    Loop
                    _watch.Stop()
                End Using

                If _isCanceled Then
                    System.IO.File.Delete(target)
                    Exit For
                End If
                If i = 0 Then _size = If(_currentFileSize >= 0, _currentFileSize, _currentFileProgress)
                done.Add(target)
            Next
        Catch ex As Exception
            _errorString = If(_currentFile Is Nothing, "", _currentFile.Path & ": ") & ex.Message
        End Try

        If _isCanceled AndAlso DeleteCompletedFilesAfterCancel Then
            Raise(Sub() RaiseEvent DeletingFilesAfterCancel(Me, EventArgs.Empty))
            For Each fileName As String In done
                System.IO.File.Delete(fileName)
            Next
        End If
        _isBusy = False
        Raise(Sub() RaiseEvent StateChanged(Me, EventArgs.Empty))
        If _isCanceled Then
            Raise(Sub() RaiseEvent Canceled(Me, EventArgs.Empty))
        Else
            Raise(Sub() RaiseEvent Completed(Me, EventArgs.Empty))
        End If
    End Sub

    ''' <summary>
    ''' Raises an event on the thread that called Start, and waits until it is handled.
    ''' </summary>
    Private Sub Raise(ByVal raiseIt As Action)
        If _context Is Nothing Then
            raiseIt()
        Else
            _context.Send(Sub(state) raiseIt(), Nothing)
        End If
    End Sub
End Class
