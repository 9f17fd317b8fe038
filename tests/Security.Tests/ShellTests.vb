Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports SysaLix.Common
Imports SysaLix.Common.Shell
Imports Xunit

''' <summary>
''' Runs Utils against Unix programs (/bin/sh, /bin/true, /bin/sleep), so these tests need such a
''' host.
''' </summary>
Public Class ShellTests

    ' A copy of sleep under a name of its own, so that only this test's processes carry it.
    Private Shared Function SleepCopy(folder As String) As String
        ' The first 8 hex digits of a new GUID make the name unique, so searching by name finds
        ' only copies started here.
        Dim program As String = Path.Combine(folder, "slp" & Guid.NewGuid().ToString("N").Substring(0, 8))
        File.Copy("/bin/sleep", program)
        Return program
    End Function

    ''' <summary>
    ''' Polls up to 50 times at 100 ms, about 5 seconds, and returns False as soon as no process has
    ''' the name.
    ''' </summary>
    Private Shared Function StillRunning(name As String) As Boolean
        For i As Integer = 1 To 50
            If Process.GetProcessesByName(name).Length = 0 Then Return False
            Thread.Sleep(100)
        Next
        Return True
    End Function

    <Fact>
    Public Sub ProgramsAreRunAndWaitedForOrEndedAfterTheTimeOut()
        Dim folder As String = LoggingTests.NewDir()
        Dim sleeper As String = SleepCopy(folder)
        Try
            ' RunAppWait waits and returns the exit code, here 3.
            Assert.Equal(3, Utils.RunAppWait("/bin/sh", "-c ""exit 3""", WindowStyle.Normal))
            ' With False it does not wait and returns 0.
            Assert.Equal(0, Utils.RunAppWait("/bin/sh", "-c ""exit 3""", WindowStyle.Normal, False))
            ' A missing program throws an Exception whose message contains its path.
            Assert.Contains("missing", Assert.Throws(Of Exception)(Function() Utils.RunAppWait(Path.Combine(folder, "missing"), "", WindowStyle.Normal)).Message)
            Assert.True(New Utils().StartAppAndWait("/bin/true", "", WindowStyle.Hidden))

            ' A program that ends within the time-out is left alone; one that runs longer is ended.
            Utils.RunAppWaitTimeOut("/bin/true", "", 5000)
            ' sleep is asked for 30 seconds but allowed 300 ms, so it must be ended.
            Utils.RunAppWaitTimeOut(sleeper, "30", 300)
            Assert.False(StillRunning(Path.GetFileName(sleeper)))

            ' The shell runs an executable script itself.
            Dim script As String = Path.Combine(folder, "open.sh")
            File.WriteAllText(script, "#!/bin/sh" & vbLf & "echo opened > """ & Path.Combine(folder, "marker") & """" & vbLf)
            ' The script needs the execute bit to run by itself.
            Process.Start("chmod", "+x """ & script & """").WaitForExit()
            ' ExecuteFile returns without waiting for the script, so the marker is polled for
            ' below.
            Assert.True(Utils.ExecuteFile(script, WindowStyle.Normal))
            For i As Integer = 1 To 50
                If File.Exists(Path.Combine(folder, "marker")) Then Exit For
                Thread.Sleep(100)
            Next
            Assert.Equal("opened", File.ReadAllText(Path.Combine(folder, "marker")).Trim())
        Finally
            ' Cleanup in case an assertion failed while a copy was still running.
            Utils.KillAllProcess(Path.GetFileName(sleeper))
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ProcessesAreFoundAndKilledByNameAndTitle()
        Dim folder As String = LoggingTests.NewDir()
        Dim sleeper As String = SleepCopy(folder)
        Dim name As String = Path.GetFileName(sleeper)
        Try
            Dim shell As New Utils
            ' With False StartAppAndWait returns at once and sleep keeps running for the name and
            ' title lookups.
            Assert.True(shell.StartAppAndWait(sleeper, "30", WindowStyle.Normal, False))
            ' The title is read from the running process, so FindProcess gets a pair that really
            ' exists.
            Dim title As String = Process.GetProcessesByName(name)(0).MainWindowTitle
            ' A matching name and title give a non-zero handle; a changed title gives IntPtr.Zero.
            Assert.NotEqual(IntPtr.Zero, Utils.FindProcess(name, title))
            Assert.Equal(IntPtr.Zero, Utils.FindProcess(name, title & "?"))
            Assert.True(Utils.KillProcess(name, title, 100, False))
            ' A title no process has gives False.
            Assert.False(Utils.KillProcess(name, title & "?", 100, True))
            ' The instance KillProcess ends the process this Utils started.
            Assert.True(shell.KillProcess())
            Assert.False(StillRunning(name))

            shell.StartAppAndWait(sleeper, "30", WindowStyle.Normal, False)
            ' With True the process found by name and title is ended.
            Utils.KillProcess(name, title, 100, True)
            Assert.False(StillRunning(name))

            shell.StartAppAndWait(sleeper, "30", WindowStyle.Normal, False)
            shell.StartAppAndWait(sleeper, "30", WindowStyle.Normal, False)
            Assert.True(Utils.KillAllProcess(name))
            Assert.False(StillRunning(name))
            Assert.False(Utils.KillAllProcess(name))
        Finally
            Utils.KillAllProcess(name)
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub AssociateFileLinksTheExtensionToItsProgram()
        ' A unique extension keeps these registry keys apart from real associations.
        Dim id As String = "sxt" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim progId As String = id & "_auto_file\"
        Dim command As String = "/usr/bin/" & id & " ""%1"""
        ' Each row is a ClassesRoot key path and the default value expected under it.
        Dim expected(,) As String = {{progId, "Test file"}, {progId & "DefaultIcon\", "/tmp/" & id & ".ico"},
            {progId & "shell\", "open"}, {progId & "shell\open\", "Open it"}, {progId & "shell\open\command\", command},
            {progId & "shell\open\ddeexec\Application\", id}, {progId & "shell\open\ddeexec\Topic\", "system"},
            {"Applications\" & id & ".exe\shell\open\command\", command}, {"." & id, id & "_auto_file"}}
        Dim found As New List(Of String)
        Dim flags As New List(Of Object)
        Try
            ' Called inside Try so the keys are removed even if AssociateFile throws.
            Utils.AssociateFile("." & id, "Test file", id, id & ".exe", command, "/tmp/" & id & ".ico", "Open it")
        Finally
            ' Mono keeps each key's values under the path they were written by until that key is
            ' closed: each is read and closed by the same path before the keys are deleted.
            For i As Integer = 0 To expected.GetUpperBound(0)
                Using key As RegistryKey = Registry.ClassesRoot.OpenSubKey(expected(i, 0))
                    ' A missing key is recorded as Nothing, so the assertions below show which key
                    ' was not written.
                    found.Add(If(key Is Nothing, Nothing, CStr(key.GetValue(""))))
                    If i = 0 AndAlso key IsNot Nothing Then flags.AddRange({key.GetValue("EditFlags"), key.GetValue("BrowserFlags")})
                End Using
            Next
            ' With False, DeleteSubKeyTree does not throw when the key is absent.
            Registry.ClassesRoot.DeleteSubKeyTree(id & "_auto_file", False)
            Registry.ClassesRoot.DeleteSubKeyTree("Applications\" & id & ".exe", False)
            Registry.ClassesRoot.DeleteSubKeyTree("." & id, False)
        End Try
        ' The checks run only after cleanup, so a failure cannot leave keys behind.
        For i As Integer = 0 To expected.GetUpperBound(0)
            Assert.Equal(expected(i, 1), found(i))
        Next
        ' EditFlags and BrowserFlags on the ProgID key are expected to be the integers 0 and 8.
        Assert.Equal(New Object() {0, 8}, flags.ToArray())
    End Sub

End Class
