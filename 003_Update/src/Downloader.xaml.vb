Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports SysaLix.Common
Imports SysaLix.Common.Helper
Imports System.Windows.Threading


''' <summary>
''' Interaction logic for Update.xaml
''' </summary>
Partial Public Class Downloader

    ''' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' Local Variables
    ''' '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private ReadOnly _downloader As New FileDownloader
    Private _commandLineArgs As CommandLine
    Private _product As String = ""

    Private ReadOnly _tmr As New DispatcherTimer
    Private _isTick As Boolean = False

    Sub New()
        MyBase.New()

        ' This call is required by the designer.
        Me.InitializeComponent()
    End Sub

    Public Sub DragWindow(sender As Object, args As System.Windows.Input.MouseButtonEventArgs)
        DragMove()
    End Sub

    ''' <summary>
    ''' Runs all the functions after the window is loaded
    ''' </summary>
    Private Sub WindowLoaded(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim assMain = New AssemblyInfo
        WindowTitle.Content &= assMain.Version

        ' Make sure we subscribe to all events
        AddHandler _downloader.StateChanged, AddressOf DownloaderStateChanged
        AddHandler _downloader.CalculatingFileSize, AddressOf DownloaderCalculationFileSize
        AddHandler _downloader.ProgressChanged, AddressOf DownloaderProgressChanged
        AddHandler _downloader.FileDownloadAttempting, AddressOf DownloaderFileDownloadAttempting
        AddHandler _downloader.FileDownloadStarted, AddressOf DownloaderFileDownloadStarted
        AddHandler _downloader.Completed, AddressOf DownloaderCompleted
        AddHandler _downloader.CancelRequested, AddressOf DownloaderCancelRequested
        AddHandler _downloader.DeletingFilesAfterCancel, AddressOf DownloaderDeletingFilesAfterCancel
        AddHandler _downloader.Canceled, AddressOf DownloaderCanceled

        AddHandler _tmr.Tick, AddressOf TmrTick
        _tmr.Interval = New TimeSpan(0, 0, 1)
        _tmr.Start()

        ' Hide options
        CbUseProgress.Visibility = Visibility.Hidden
        CbDeleteCompletedFiles.Visibility = Visibility.Hidden

        ' Disable the start/pause/stop buttons for now
        BtnStart.IsEnabled = False
        BtnPause.IsEnabled = False
        BtnResume.IsEnabled = False
        BtnStop.IsEnabled = False

        Try
            ' Add links to the list box and make sure we can process them
            RunFromCommandLine()
        Catch ex As Exception
            Dim currentMethod As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            MessageBox.Show(My.Resources.msgError & currentMethod & ": " & _
                            Environment.NewLine & ex.ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End Try

        ' Start the download
        BtnStartClick("", Nothing)
    End Sub

    ''' <summary>
    ''' Reads the download settings and files from the command line
    ''' </summary>
    Public Sub RunFromCommandLine()
        Try
            ' Declare local variables
            Dim commandLineArray(), fileArray() As String
            Dim count As Integer

            ' Check if run from a previous app
            Try
                ' Split and get the data from the command line
                commandLineArray = {}
                Helper.Strings.Split(Environment.CommandLine, " /", commandLineArray, -1, "")
                For count = 0 To commandLineArray.Length - 1
                    commandLineArray(count) = "/" & commandLineArray(count)
                Next

                _commandLineArgs = New CommandLine(commandLineArray)

                ' Set the local directory to download to
                _downloader.LocalDirectory = _commandLineArgs("path").TrimEnd(Chr(34))
                ' Store the product
                _product = _commandLineArgs("product").TrimEnd(Chr(34))


                'Add files to the download list and file array
                fileArray = {1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1}
                _downloader.Files.Clear()

                For count = 1 To 10
                    Try
                        fileArray(count) = _commandLineArgs("f" & count)
                        If fileArray(count) IsNot Nothing AndAlso fileArray(count).Length >= 8 Then
                            ' Take out part of the file we do not need
                            If fileArray(count).IndexOf(Chr(34)) > 0 Then
                                fileArray(count) = fileArray(count).Substring(0, fileArray(count).IndexOf(Chr(34)))
                            End If

                            LstFiles.Items.Add(fileArray(count))

                            _downloader.Files.Add(New FileDownloader.FileInfo(fileArray(count)))
                        End If
                    Catch ex As Exception

                    End Try
                Next
            Catch ex As Exception
                Throw New Exception(My.Resources.msgError & System.Reflection.MethodBase.GetCurrentMethod().Name & ": " & _
                            Environment.NewLine & ex.ToString)
            End Try
        Finally
        End Try
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' <summary>
    ''' Runs the downloaded file when the download is completed
    ''' </summary>
    Private Sub DownloaderCompleted(ByVal sender As Object, ByVal e As EventArgs)
        _isTick = True
        LblStatus.Content = String.Format("Download complete, downloaded {0} files.", _downloader.Files.Count)

        Try
            If _downloader.ErrorString <> "" OrElse _downloader.Size = 0 Then
                MsgBox("Failed to load, try another time! Error message:" & Environment.NewLine & _downloader.ErrorString)
                If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & _product & ".exe") Then
                    System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory & _product & ".exe")
                End If
                End
            End If

            ' Check if returned file is the correct filesize, if not show a message and return
            Dim myFile As New System.IO.FileInfo(_downloader.LocalDirectory & "\" & _downloader.Files(0).Name)

            If (myFile.Length <> _downloader.Size) Then
                MsgBox("Failed to load, try another time!")
                If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & _product & ".exe") Then
                    System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory & _product & ".exe")
                End If
                End
            End If

            ' Run new files
            ' Using the new setup files we can have one file to be run
            ' So lets handle that
            System.Diagnostics.Process.Start(_downloader.LocalDirectory & "\" & _downloader.Files(0).Name)
            ' Close down the app
            End
        Catch ex As Exception
            MessageBox.Show(My.Resources.msgError & System.Reflection.MethodBase.GetCurrentMethod().Name & ": " & _
                            Environment.NewLine & ex.ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' User interface functionality
    ''' '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub BtnStartClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        _downloader.Start()
    End Sub

    Private Sub BtnPauseClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Pause current downoad
        _downloader.Pause()
    End Sub

    Private Sub BtnResumeClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Resume a paused download
        _downloader.Resume()
    End Sub

    Private Sub BtnStopClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        _downloader.Stop()
    End Sub

    Private Sub DownloaderStateChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Whenever the state of the downloader is about to change,
        ' adjust the state of the UI
        BtnStart.IsEnabled = _downloader.CanStart
        BtnStop.IsEnabled = _downloader.CanStop
        BtnPause.IsEnabled = _downloader.CanPause
        BtnResume.IsEnabled = _downloader.CanResume

        ' Disable UI elements from the application that could
        ' mess things up during download
        CbUseProgress.IsEnabled = Not _downloader.IsBusy
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' Downloader progress functionality
    ''' '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub DownloaderCalculationFileSize(ByVal sender As Object, ByVal fileNr As Integer)
        LblStatus.Content = String.Format("Calculating file sizes - file {0} of {1}", fileNr, _downloader.Files.Count)
    End Sub

    Private Sub DownloaderProgressChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Return if the timer has not ticked since the last update and we get numbers under 99%
        If (_isTick = False) AndAlso (_downloader.CurrentFilePercentage < 99) Then
            Return
        End If

        Try
            PBarFileProgress.Value = _downloader.CurrentFilePercentage
        Catch ex As Exception

        End Try
        LblFileProgress.Content = String.Format("Downloaded {0} of {1} ({2}%)", FileDownloader.FormatSizeBinary(_downloader.CurrentFileProgress), FileDownloader.FormatSizeBinary(_downloader.CurrentFileSize), _downloader.CurrentFilePercentage) & _
                                  String.Format(" - {0}/s", FileDownloader.FormatSizeBinary(CType(_downloader.DownloadSpeed, Long)))

        If _downloader.SupportsProgress Then
            PBarTotalProgress.Value = _downloader.TotalPercentage
            LblTotalProgress.Content = String.Format("Downloaded {0} of {1} ({2}%)", FileDownloader.FormatSizeBinary(_downloader.TotalProgress), FileDownloader.FormatSizeBinary(_downloader.TotalSize), _downloader.TotalPercentage)
        End If
        _isTick = False
    End Sub

    Private Sub TmrTick()
        _isTick = True
    End Sub

    Private Sub DownloaderFileDownloadAttempting(ByVal sender As Object, ByVal e As EventArgs)
        LblStatus.Content = String.Format("Preparing {0}", _downloader.CurrentFile.Path)
    End Sub

    Private Sub DownloaderFileDownloadStarted(ByVal sender As Object, ByVal e As EventArgs)
        LblStatus.Content = String.Format("Downloading {0}", _downloader.CurrentFile.Path)
        LblFileSize.Content = String.Format("File size: {0}", FileDownloader.FormatSizeBinary(_downloader.CurrentFileSize))
        LblSavingTo.Content = String.Format("Saving to {0}\{1}", _downloader.LocalDirectory, _downloader.CurrentFile.Name)
    End Sub

    Private Sub DownloaderCancelRequested(ByVal sender As Object, ByVal e As EventArgs)
        LblStatus.Content = "Canceling downloads..."
    End Sub

    Private Sub DownloaderDeletingFilesAfterCancel(ByVal sender As Object, ByVal e As EventArgs)
        LblStatus.Content = "Canceling downloads - deleting files..."
    End Sub

    Private Sub DownloaderCanceled(ByVal sender As Object, ByVal e As EventArgs)
        LblStatus.Content = "Download(s) canceled"
        PBarFileProgress.Value = 0
        PBarTotalProgress.Value = 0

        LblFileProgress.Content = "-"
        LblTotalProgress.Content = "-"
        LblFileSize.Content = "-"
        LblSavingTo.Content = "-"
    End Sub


    Private Sub CbUseProgressChecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        _downloader.SupportsProgress = CbUseProgress.IsChecked
    End Sub

    Private Sub CbDeleteCompletedFilesChecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        _downloader.DeleteCompletedFilesAfterCancel = CbDeleteCompletedFiles.IsChecked
    End Sub

    Private Sub BtnCloseClick(sender As Object, e As System.Windows.RoutedEventArgs)
        Close()
    End Sub
End Class
