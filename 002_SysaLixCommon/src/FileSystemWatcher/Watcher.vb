Imports System.IO
Imports SysaLix.Common.IO.FilesAndDir

Namespace FileSystemWatcher
''' <summary>
''' Wraps one FileSystemWatcher and reports each event as one line of text through
''' FolderFileChanged. It also holds the file move helpers.
''' </summary>
Public Class Watcher
    Dim myWatcher As New System.IO.FileSystemWatcher()
    ''' <summary>
    ''' Событие - изменения файла
    ''' </summary>
    ''' <param name="sMessage">Строка в которой файл наименование файла</param>
    ''' <remarks></remarks>
    Public Delegate Sub FolderFileChangedEventHandler(ByVal sMessage As String)
    ''' <summary>
    ''' Without a SynchronizingObject this is raised on thread pool threads, so UI handlers must
    ''' marshal to the UI thread.
    ''' </summary>
    Public Event FolderFileChanged As FolderFileChangedEventHandler
    ''' <summary>
    ''' Запустить Watcher
    ''' </summary>
    ''' 
    ''' <param name="FolderPath">папка куда устанавливается Watcher</param>
    ''' 
    ''' <param name="chkSubFolders">включая подпапки</param>
    ''' <param name="chkAttributes">отлеживание изменения свойст(атрибуты)</param>
    ''' <param name="chkCreationTime">отлеживание изменения времени создания</param>
    ''' <param name="chkDirectoryName">отлеживание изменения имени </param>
    ''' <param name="chkFileName">отлеживание изменения имени файла </param>
    ''' <param name="chkLastAccess">отлеживание последнего доступа </param>
    ''' <param name="chkLastWrite">отлеживание последней записи файла </param>
    ''' <param name="chkSecurity">отлеживание изменения безопасности </param>
    ''' <param name="chkSize">отлеживание размера </param>
    ''' 
    ''' <returns>Правда стартанули фильтер</returns>
    ''' 
    Public Function StartWatcher(ByVal FolderPath As String, _
                            ByVal chkSubFolders As Boolean, _
                            ByVal chkAttributes As Boolean, _
                            ByVal chkCreationTime As Boolean, _
                            ByVal chkDirectoryName As Boolean, _
                            ByVal chkFileName As Boolean, _
                            ByVal chkLastAccess As Boolean, _
                            ByVal chkLastWrite As Boolean, _
                            ByVal chkSecurity As Boolean, _
                            ByVal chkSize As Boolean, Optional ByVal filter As String = "*.*") As Boolean

        'Проверяем существует ли такая папка
        If System.IO.Directory.Exists(FolderPath) Then
            ' If the folder does not exist, nothing starts and the function returns False.
            Try
                With myWatcher
                    ' Включая подпапки
                    .IncludeSubdirectories = chkSubFolders
                    ' Устнавливаем путь фильтра
                    .Path = FolderPath
                    .Filter = filter
                    ' The filter is cleared first so that only the selected flags, combined with
                    ' Or, remain.
                    .NotifyFilter = Nothing
                    '  отлеживание изменения свойст(атрибуты)
                    If chkAttributes Then .NotifyFilter = NotifyFilters.Attributes
                    '  отлеживание изменения времени создания
                    If chkCreationTime Then .NotifyFilter = .NotifyFilter Or _
                                                                        NotifyFilters.CreationTime
                    '  отлеживание изменения имени 
                    If chkDirectoryName Then .NotifyFilter = .NotifyFilter Or _
                                                                        NotifyFilters.DirectoryName
                    '  отлеживание изменения имени файла 
                    If chkFileName Then .NotifyFilter = .NotifyFilter Or _
                                                                        NotifyFilters.FileName
                    '  отлеживание последнего доступа 
                    If chkLastAccess Then .NotifyFilter = .NotifyFilter Or _
                                                                        NotifyFilters.LastAccess
                    '  отлеживание последней записи файла 
                    If chkLastWrite Then .NotifyFilter = .NotifyFilter Or _
                                                                        NotifyFilters.LastWrite
                    '  отлеживание изменения безопасности 
                    If chkSecurity Then .NotifyFilter = .NotifyFilter Or _
                                                                        NotifyFilters.Security
                    '  отлеживание размера 
                    If chkSize Then .NotifyFilter = .NotifyFilter Or _
                                                   NotifyFilters.Size

                End With
                'обработка событий
                AddHandler myWatcher.Changed, _
                                    New System.IO.FileSystemEventHandler(AddressOf FileChanged)
                ' Each call to StartWatcher adds these handlers again, so calling it twice on one
                ' instance reports every event twice.
                AddHandler myWatcher.Created, _
                                    New FileSystemEventHandler(AddressOf FileChanged)
                AddHandler myWatcher.Deleted, _
                                    New FileSystemEventHandler(AddressOf FileChanged)
                AddHandler myWatcher.Error, _
                                    New ErrorEventHandler(AddressOf FileError)
                AddHandler myWatcher.Renamed, _
                                    New RenamedEventHandler(AddressOf FileRenamed)
                ' начинаем мониторинг (стартуем)
                myWatcher.EnableRaisingEvents = True
                ' watcher выполнен
                StartWatcher = True

            Catch ex As Exception
                Throw New Exception(Logger.FixIt.ErrorDetails(ex))
            End Try
        End If
    End Function
    ''' <summary>
    ''' After Dispose this instance cannot be started again; use a new Watcher instead.
    ''' </summary>
    Public Sub StopWatcher()
        myWatcher.EnableRaisingEvents = False
        myWatcher.Dispose()
    End Sub
#Region "Работа с данными"

    ''' <summary>
    ''' Безопасное перемещение файла 
    ''' </summary>
    ''' <param name="sourceFileName">"c:\temp\File.txt"</param>
    ''' <param name="destinationFileName">"c:\temp\File1.txt"</param>
    ''' <returns>bool</returns>
    ''' <remarks>Оставляем файл если не удалось перенести</remarks>
    Public Function MoveSafeFile(ByVal sourceFileName As String, ByVal destinationFileName As String) As Boolean
        ' The source is opened exclusively, copied, then truncated to zero length. Finally deletes
        ' it only when its size is 0, so a failed copy leaves the original in place.
        Dim s As FileStream = Nothing
        Try
            ' Открываем файл до загрузки и по окончании сохраняем
            s = New FileStream(sourceFileName, FileMode.Open, FileAccess.ReadWrite, FileShare.None)

            ' An empty source returns False, but Finally still deletes it because its size is 0.
            If s.Length = 0 Then
                Return False
            End If
            'пишем в файл; при ошибке копирования источник не трогаем
            If WriteStreamToFile(s, destinationFileName) <> "" Then Return False
            ' перед закрытием файла очищаем его
            s.SetLength(0)
            'закрываем файл
            s.Close()
            Return True

        Catch ex As SystemException
            ' Only SystemException turns into False; other exceptions propagate after Finally
            ' runs.
            Return False
        Finally
            'закрываем файл
            If s IsNot Nothing Then s.Close()
            'проверяем (чтобы точно закрыть)
            If File.Exists(sourceFileName) AndAlso GetFileSize(sourceFileName) = 0 Then
                'если все нормально и файл пустой то можно спокойно удалять
                File.Delete(sourceFileName)
            End If
        End Try
    End Function
    ''' <summary>
    ''' В случае если что то пошло не так, пробуем еще 1 раз
    ''' </summary>
    ''' <param name="fileName">"c:\temp\File.txt"</param>
    ''' <param name="destinationFileName">"c:\temp\File1.txt"</param>
    ''' <returns>bool</returns>
    ''' <remarks></remarks>
    Public Shared Function MoveSafeFileRepeat(ByVal fileName As String, ByVal destinationFileName As String) As Boolean
        ' Returns what MoveSafeFile returned; the second attempt runs only when the first throws.
        Dim MyWatch As New Watcher()
        Try
            Try
                Return MyWatch.MoveSafeFile(fileName, destinationFileName)
            Catch ex As Exception
                'Спим случайно(но не более секунды) и пробуем еще
                System.Threading.Thread.Sleep(Int(501 * Rnd() + 0))
                'Если файла нету то все хорошо
                If (Not File.Exists(fileName)) Then Exit Try
                ' An exception from this second attempt is wrapped by the outer Catch, with both
                ' paths in the message.
                Return MyWatch.MoveSafeFile(fileName, destinationFileName)
            End Try

        Catch ex As Exception
            Throw New Exception("Ошибка в MoveSafeFile (Безопасное перемещение файла.)" & vbNewLine & _
                                "данные в момент ошибки" & vbNewLine & _
                                "fileName(Полный путь файла) = " & fileName.ToString & vbNewLine & _
                                "destinationFileName(Полный путь куда переместить) = " & destinationFileName.ToString & vbNewLine & vbNewLine & vbNewLine & _
                                Logger.FixIt.ErrorDetails(ex))
        Finally
            MyWatch = Nothing
        End Try
    End Function

#End Region

#Region "События"

    ''' <summary>
    ''' При изменении файла
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FileChanged(ByVal source As Object, _
                  ByVal e As System.IO.FileSystemEventArgs)
        Dim sMessage As String = ""
        Try
            ' Renames go to FileRenamed. Any other change type leaves the prefix empty.
            Select Case e.ChangeType
                Case WatcherChangeTypes.Changed
                    sMessage = "Changed: |"
                Case WatcherChangeTypes.Created
                    sMessage = "Created: |"
                Case WatcherChangeTypes.Deleted
                    sMessage = "Deleted: |"
            End Select
            ' The format is "Changed: |C:\dir\a.txt|<date time>:<milliseconds>", with fields split
            ' by "|".
            sMessage = sMessage & e.FullPath.ToString & "|" & DateTime.Now.ToString & ":" & DateTime.Now.Millisecond
            'CallBack
            RaiseEvent FolderFileChanged(sMessage)
        Catch ex As Exception
            'CallBack
            RaiseEvent FolderFileChanged(Logger.FixIt.ErrorDetails(ex))
        End Try
    End Sub
    ''' <summary>
    ''' при переименовывании
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FileRenamed(ByVal source As Object, _
                  ByVal e As System.IO.RenamedEventArgs)
        Dim sMessage As String = ""
        Try
            ' OldName is the old path relative to the watched folder, appended after "//OldName=".
            sMessage = sMessage & "Renamed: |" & e.FullPath.ToString & "//OldName=" & e.OldName & "|" & DateTime.Now.ToString & ":" & DateTime.Now.Millisecond
            'CallBack
            RaiseEvent FolderFileChanged(sMessage)
        Catch ex As Exception
            'CallBack
            RaiseEvent FolderFileChanged(Logger.FixIt.ErrorDetails(ex))
        End Try

    End Sub
    ''' <summary>
    ''' при поломке
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FileError(ByVal source As Object, _
                     ByVal e As System.IO.ErrorEventArgs)
        Try
            ' Reported without a type prefix, only the message text and the time, so listeners
            ' tell it apart by the missing "|" path field.
            Dim sMessage = e.GetException().Message & "|" & DateTime.Now.ToString
            'CallBack
            RaiseEvent FolderFileChanged(sMessage)
        Catch ex As Exception
            'CallBack
            RaiseEvent FolderFileChanged(Logger.FixIt.ErrorDetails(ex))
        End Try
    End Sub

#End Region

End Class
End Namespace
