' Starts, waits for, finds and stops external processes, and registers a file-extension
' association in the registry. Most members are shared; several wrap failures in a new exception
' whose message lists the arguments and the FixIt.ErrorDetails text. StartAppAndWait and the
' parameterless KillProcess are the only instance members and are linked through startedProcess,
' so they must be called on the same Utils object and in that order. FindProcess and the shared
' KillProcess act only on the first process of the given name whose main window title matches
' exactly.
Imports SysaLix.Common.Constants
Imports SysaLix.Common.Helper
Imports SysaLix.Common.Logger
Imports Microsoft.Win32
Imports System.Diagnostics


Namespace Shell
''' <summary>
''' Process, shell and registry helpers. The instance members share field startedProcess, so KillProcess() acts
''' on the last process started by StartAppAndWait on the same instance.
''' </summary>
Public Class Utils

    Dim startedProcess As System.Diagnostics.Process

    ''' <summary>
    ''' Returns True after requesting termination of a still-running started process, without
    ''' waiting for it to exit; with no process started, or one already exited, it falls through and
    ''' returns False.
    ''' </summary>
    Public Function KillProcess() As Boolean
        If startedProcess IsNot Nothing AndAlso Not startedProcess.HasExited Then
            startedProcess.Kill()
            Return True
        End If
    End Function


    ''' <summary>
    ''' Runs a fixed executable with the arguments options "compressFile" listFile "files", quoting
    ''' compressFile and files but not listFile; e.g. ("-a", "out.zip", "lst", "*.txt") gives -a
    ''' "out.zip" lst "*.txt". Blocks until the process exits.
    ''' </summary>
    Public Shared Function CompressFiles(ByVal options As String, ByVal compressFile As String, ByVal listFile As String, ByVal files As String) As String
        Dim startInfo As New ProcessStartInfo("Wzzip.exe")
        Dim proc As Process = Nothing
        Dim output As String = ""

        With startInfo
            .Arguments = options & " """ & compressFile & """ " & listFile & " """ & files & """"
            ' Shell execute lets the shell locate the executable; it also rules out output
            ' redirection, so output stays empty and the function returns an empty string.
            .UseShellExecute = True
            .WindowStyle = ProcessWindowStyle.Hidden
            .RedirectStandardOutput = False
        End With

        Try
            proc = Process.Start(startInfo)
            If startInfo.RedirectStandardOutput Then
                output = proc.StandardOutput.ReadToEnd
            End If
            proc.WaitForExit()
        Catch ex As Exception
            Throw ex
        Finally
            ' proc is Nothing when Start threw; otherwise the process handle is closed on every
            ' path.
            If IsNothing(proc) = False Then
                proc.Close()
            End If
        End Try

        Return output
    End Function

    ''' <summary>
    ''' Starts fileName and, when wait is True, blocks with no timeout and returns its exit code;
    ''' with wait False it returns 0 at once, the same value a process that exits with code 0 would
    ''' give.
    ''' </summary>
    Public Shared Function RunAppWait(ByVal fileName As String, ByVal arguments As String, ByVal windowStyle As WindowStyle, Optional ByVal wait As Boolean = True) As Integer
        Dim startInfo As New ProcessStartInfo
        Try
            startInfo.FileName = fileName
            startInfo.Arguments = arguments
            startInfo.WindowStyle = windowStyle

            Dim procProcess As Process

            procProcess = System.Diagnostics.Process.Start(startInfo)

            If wait Then
                procProcess.WaitForExit()
                Return procProcess.ExitCode
            Else
                Return 0
            End If
        Catch ex As Exception
            ' The message repeats each argument so the failing call can be reconstructed from the
            ' text alone.
            Throw New Exception(Stringss.ErrorIn & " Utils.RunAppWait (Ждем окончание процесса, который запустили)" & vbNewLine & _
                "данные в момент ошибки" & vbNewLine & "fileName(Запускаемый файл, окончание которого ждем) = " & _
                                fileName.ToString & vbNewLine & "arguments(Параметры для запускаемого файла) = " & _
                                arguments.ToString & vbNewLine & "WindowStyle(Как представлять окно запускаемого приложения" & _
                                "Запускаемый файл, окончание которого ждем) = " & _
                                windowStyle.ToString & vbNewLine & "Wait(Ждать, не ждать окончания процесса) = " & _
                                wait.ToString & vbNewLine & vbNewLine & FixIt.ErrorDetails(ex))
        End Try
    End Function

    ''' <summary>
    ''' UseShellExecute is False here, so fileName must be an executable, not a document. The
    ''' started process is kept in startedProcess so KillProcess() can stop it. Waiting has no timeout.
    ''' </summary>
    Public Function StartAppAndWait(ByVal fileName As String, ByVal arguments As String, ByVal windowStyle As WindowStyle, Optional ByVal isWait As Boolean = True) As Boolean
        Dim startInfo As New ProcessStartInfo
        Try
            startInfo.FileName = fileName
            startInfo.Arguments = arguments
            startInfo.WindowStyle = windowStyle
            startInfo.UseShellExecute = False
            startedProcess = Diagnostics.Process.Start(startInfo)
            ' Start can return Nothing without throwing; the error is shown through
            ' Wrapper.ShowError and Exit Function leaves the result False.
            If startedProcess Is Nothing Then
                Wrapper.ShowError(Errors.StartAppAndWait_1 & vbNewLine & "Error in Utils.StartAppAndWait " & vbNewLine & _
                       "details: " & vbNewLine & _
                       "fileName = " & fileName.ToString & vbNewLine & _
                       "arguments = " & arguments.ToString & vbNewLine & _
                       "WindowStyle = " & windowStyle.ToString & vbNewLine & _
                       "isWait = " & isWait.ToString, _
                       MessageType.Errors, True, False, True)
                Exit Function
            End If
            If isWait AndAlso (Not startedProcess Is Nothing) Then
                startedProcess.WaitForExit()
            End If
            ' True means the process started and, if isWait, exited; it says nothing of the exit
            ' code.
            StartAppAndWait = True
        Catch ex As Exception
            Throw New Exception(Stringss.ErrorIn & " Utils.StartAppAndWait (Ждем окончание процесса, который запустили)" & vbNewLine & _
             "данные в момент ошибки" & vbNewLine & "fileName(Запускаемый файл, окончание которого ждем) = " & _
                             fileName.ToString & vbNewLine & "arguments(Параметры для запускаемого файла) = " & _
                             arguments.ToString & vbNewLine & "WindowStyle(Как представлять окно запускаемого приложения" & _
                             "Запускаемый файл, окончание которого ждем) = " & _
                             windowStyle.ToString & vbNewLine & "isWait(Ждать, не ждать окончания процесса) = " & _
                             isWait.ToString & vbNewLine & vbNewLine & FixIt.ErrorDetails(ex))
        End Try
    End Function


    ''' <summary>
    ''' Waits up to timeOut milliseconds; if the process is still running, a responsive one is asked
    ''' to close its main window and an unresponsive one is killed, e.g. timeOut 5000 with a hung
    ''' window ends in Kill. No wait follows either request, so the process may still be running on
    ''' return, and exceptions are not wrapped.
    ''' </summary>
    Public Shared Sub RunAppWaitTimeOut(ByVal fileName As String, ByVal arguments As String, ByVal timeOut As Integer) ' in milliseconds
        Dim procStartInfo As New ProcessStartInfo
        Dim procProcess As Process
        procStartInfo.FileName = fileName
        procStartInfo.Arguments = arguments
        procProcess = System.Diagnostics.Process.Start(procStartInfo)
        procProcess.WaitForExit(timeOut)
        If Not procProcess.HasExited Then
            If procProcess.Responding Then
                procProcess.CloseMainWindow()
            Else
                procProcess.Kill()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shell execute lets fileName be a document opened by its associated program. The result is
    ''' Process.Start's flag, False when no new process was started; exceptions become a
    ''' SystemException carrying only the original message.
    ''' </summary>
    Public Shared Function ExecuteFile(ByVal fileName As String, ByVal windowStyle As WindowStyle) As Boolean
        Dim proc As New Process
        Try

            With proc
                .StartInfo.FileName = fileName
                .StartInfo.UseShellExecute = True
                .StartInfo.RedirectStandardOutput = False
                .StartInfo.WindowStyle = windowStyle
                ExecuteFile = .Start()
            End With

        Catch e As System.Exception
            Throw New SystemException( _
                    "Error in ExecuteFile" & vbNewLine & _
                    "Please verify that the filename is correct, " & _
                    "and that you have read permissions for the " & _
                    "desired directory." & vbNewLine & vbNewLine & _
                    "Exception: " & e.Message)
        End Try
    End Function

    ''' <summary>
    ''' Launches the fixed executable through the shell with the given arguments and returns without
    ''' waiting; ShowInNotepad below does the same for notepad.exe.
    ''' </summary>
    Public Shared Sub ShowInWord(ByVal arguments As String)
        Try
            Dim proc As New ProcessStartInfo With {.FileName = "winword.exe", _
                                                   .Arguments = arguments, _
                                                   .UseShellExecute = True}
            Process.Start(proc)
        Catch ex As Exception
            Throw New Exception(FixIt.ErrorDetails(ex))
        End Try
    End Sub

    Public Shared Sub ShowInNotepad(ByVal arguments As String)
        Try
            Dim proc As New ProcessStartInfo With {.FileName = "notepad.exe", _
                                                   .Arguments = arguments, _
                                                   .UseShellExecute = True}
            Process.Start(proc)
        Catch ex As Exception
            Throw New Exception(FixIt.ErrorDetails(ex))
        End Try
    End Sub

    ''' <summary>
    ''' With isKill False, returns True as a presence test once a title matches. Otherwise it asks
    ''' that process's window to close, waits up to waitBeforeKill milliseconds, and kills it if
    ''' still running, returning True. It returns False when no title matches or when the process
    ''' closed within the wait. A process matched with an empty mainWindowTitle is never killed.
    ''' </summary>
    Public Shared Function KillProcess(ByVal nameProcess As String, ByVal mainWindowTitle As String, ByVal waitBeforeKill As Integer, ByVal isKill As Boolean) As Boolean
        Try
            Dim proc As Process
            ' GetProcessesByName expects the name without extension, e.g. notepad for notepad.exe;
            ' each title is printed to the console.
            For Each proc In Process.GetProcessesByName(nameProcess)
                Console.WriteLine(proc.MainWindowTitle)
                If proc.MainWindowTitle = mainWindowTitle Then
                    If isKill = False Then
                        Return True
                    End If
                    proc.CloseMainWindow()
                    proc.WaitForExit(waitBeforeKill)
                    If proc.HasExited = False AndAlso Not mainWindowTitle = "" Then
                        proc.Kill()
                        Return True
                    End If
                    Return False
                End If
            Next
            Return False
        Catch ex As Exception
            Throw New Exception("Error in Utils.KillProcess by window title" & vbNewLine & _
                 "details: " & vbNewLine & _
                 "nameProcess = " & nameProcess.ToString & vbNewLine & _
                 "mainWindowTitle = " & mainWindowTitle.ToString & vbNewLine & _
                 "waitBeforeKill = " & waitBeforeKill & vbNewLine & _
                 "isKill = " & isKill.ToString & vbNewLine & _
                  vbNewLine & _
                 FixIt.ErrorDetails(ex))
        End Try
    End Function

    ''' <summary>
    ''' Asks every process of that name to close, gives it 10 milliseconds, then kills it if still
    ''' running. Returns True if at least one process was found, otherwise the default False.
    ''' </summary>
    Public Shared Function KillAllProcess(ByVal nameProcess As String) As Boolean
        Try
            Dim proc As Process
            For Each proc In Process.GetProcessesByName(nameProcess)
                Console.WriteLine(proc.MainWindowTitle)
                proc.CloseMainWindow()
                proc.WaitForExit(10)
                If proc.HasExited = False Then
                    proc.Kill()
                End If
                KillAllProcess = True
            Next
        Catch ex As Exception
            Throw New Exception(Stringss.ErrorIn & "Utils.KillAllProcess (Убить процесс по имени программы и Заголовку главного окна)" & vbNewLine & _
                 "данные в момент ошибки" & vbNewLine & "nameProcess( Имя программы, как оно появляется Диспетчере задач ) = " & _
                               nameProcess.ToString & vbNewLine & vbNewLine & _
                             FixIt.ErrorDetails(ex))
        End Try
    End Function

    ''' <summary>
    ''' Writes a ProgID named EXE_NAME plus "_auto_file" under HKEY_CLASSES_ROOT with description,
    ''' flags, icon, open verb, command line and DDE keys, and registers the same command under
    ''' Applications\EXE_FILE. For example, ".abc" and "myapp" give key myapp_auto_file, and .abc's
    ''' default value is set to myapp_auto_file. A failure part way leaves the keys already written
    ''' in place.
    ''' </summary>
    Public Shared Sub AssociateFile(ByVal FILE_EXTENTION_TO_ASSOCIATE As String, ByVal FILE_EXTENTION_DESCRIPTION As String, ByVal EXE_NAME As String, ByVal EXE_FILE As String, ByVal DEFAULT_OPEN_COMMAND As String, ByVal DEFAULT_ICON As String, ByVal ACTION_NAME As String)
        Try
            With Registry.ClassesRoot.CreateSubKey(EXE_NAME & "_auto_file\")
                .SetValue("", FILE_EXTENTION_DESCRIPTION)
                .SetValue("EditFlags", 0)
                .SetValue("BrowserFlags", 8)
            End With
            Registry.ClassesRoot.CreateSubKey(EXE_NAME & "_auto_file\DefaultIcon\").SetValue("", DEFAULT_ICON)
            Registry.ClassesRoot.CreateSubKey(EXE_NAME & "_auto_file\shell\").SetValue("", "open")
            Registry.ClassesRoot.CreateSubKey(EXE_NAME & "_auto_file\shell\open\").SetValue("", ACTION_NAME)
            Registry.ClassesRoot.CreateSubKey(EXE_NAME & "_auto_file\shell\open\command\").SetValue("", DEFAULT_OPEN_COMMAND)
            Registry.ClassesRoot.CreateSubKey(EXE_NAME & "_auto_file\shell\open\ddeexec\Application\").SetValue("", EXE_NAME)
            Registry.ClassesRoot.CreateSubKey(EXE_NAME & "_auto_file\shell\open\ddeexec\Topic\").SetValue("", "system")
            Registry.ClassesRoot.CreateSubKey("Applications\" & EXE_FILE & "\shell\open\command\").SetValue("", DEFAULT_OPEN_COMMAND)
            ' Written last, so the extension is redirected only after the ProgID it names exists.
            Registry.ClassesRoot.CreateSubKey(FILE_EXTENTION_TO_ASSOCIATE).SetValue("", EXE_NAME & "_auto_file")
        Catch ex As Exception
            Throw New Exception(vbNewLine & Stringss.ErrorIn & " Utils.AssociateFile (Связать расширение файла с приложением)" & vbNewLine & _
                                "данные в момент ошибки" & vbNewLine & "FILE_EXTENTION_TO_ASSOCIATE( Расширение файла ) = " & _
                                FILE_EXTENTION_TO_ASSOCIATE.ToString & vbNewLine & "FILE_EXTENTION_DESCRIPTION( Описание расширения ) = " & _
                                FILE_EXTENTION_DESCRIPTION.ToString & vbNewLine & "EXE_NAME( Имя приложения ) = " & _
                                EXE_NAME.ToString & vbNewLine & "EXE_FILE( Имя файла для обработки расширения ) = " & _
                                EXE_FILE.ToString & vbNewLine & "DEFAULT_OPEN_COMMAND( Путь к приложению ) = " & _
                                DEFAULT_OPEN_COMMAND.ToString & vbNewLine & "DEFAULT_ICON( Иконка для расширения ) = " & _
                                DEFAULT_ICON.ToString & vbNewLine & "ACTION_NAME( Действие для расширения ) = " & _
                                ACTION_NAME.ToString & vbNewLine & vbNewLine & vbNewLine & FixIt.ErrorDetails(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Returns the process handle, not a window handle, of the first process of that name whose
    ''' main window title matches exactly, or IntPtr.Zero when none does. Reading Handle for each
    ''' listed process can fail on access rights, and that failure is rethrown with the arguments.
    ''' </summary>
    Public Shared Function FindProcess(ByVal nameProcess As String, ByVal mainWindowTitle As String) As IntPtr
        Try
            Dim proc As Process
            For Each proc In Process.GetProcessesByName(nameProcess)
                Console.WriteLine(proc.MainWindowTitle & " - " & proc.Handle.ToString)
                If proc.MainWindowTitle = mainWindowTitle Then
                    Return proc.Handle
                End If
            Next
            Return IntPtr.Zero
        Catch ex As Exception
            Throw New Exception("Error in Utils.FindProcess by window title" & vbNewLine & _
                 "details: " & vbNewLine & _
                 "nameProcess = " & nameProcess.ToString & vbNewLine & _
                 "mainWindowTitle = " & mainWindowTitle.ToString & vbNewLine & _
                 vbNewLine & _
                 FixIt.ErrorDetails(ex))
        End Try
    End Function


End Class
End Namespace
