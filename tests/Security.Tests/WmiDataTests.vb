Imports System.IO
Imports SysaLix
Imports SysaLix.Common
Imports Xunit

Public Class WmiDataTests
    <Fact>
    Public Sub WmiReportsThisMachine()
        ' Only the text after the first '=' is kept and the surrounding double quotes are
        ' stripped, so PRETTY_NAME="Example OS 1" yields Example OS 1.
        Dim osName As String = File.ReadAllLines("/etc/os-release").First(Function(l) l.StartsWith("PRETTY_NAME=")).Split("="c)(1).Trim(""""c)
        Assert.Equal(osName, WMI.GetOs())

        Environment.SetEnvironmentVariable("USERDOMAIN", Environment.MachineName)
        Environment.SetEnvironmentVariable("USERNAME", Environment.UserName)
        Dim info As WMI.wmiInfo = New WMI().GetWmiInfo()
        Environment.SetEnvironmentVariable("USERDOMAIN", Nothing)
        Environment.SetEnvironmentVariable("USERNAME", Nothing)
        Assert.Equal(File.ReadAllText("/proc/sys/kernel/osrelease").Trim(), info.Version)
        ' The expected value follows the operating system's bitness, not the bitness of the test
        ' process.
        Assert.Equal(If(Environment.Is64BitOperatingSystem, "64-bit", "32-bit"), info.xBits)
        Assert.Equal(Environment.MachineName & "\" & Environment.UserName, info.UserAccountCaption)

        Assert.EndsWith(" Кб.", WMI.GetPeakWorkingSetSize(Process.GetCurrentProcess().ProcessName))
        ' An unknown process name gives an empty string instead of throwing.
        Assert.Equal("", WMI.GetPeakWorkingSetSize("no-such-process-here"))
    End Sub

    <Fact>
    Public Sub DataAccessRunsSqlAndFillsADataSet()
        ' A random file name in the temp folder keeps each run on its own database, which is
        ' deleted at the end.
        Dim dbFile As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".db")
        ' The connection string is shared, so it is set before DataAccess is created and before
        ' any connection is built from it.
        DataAccess.OCH_CONNECTION_STRING = "Data Source=" & dbFile
        Dim data As New DataAccess
        Dim statuses As New List(Of String)
        Dim completed As Integer = 0
        AddHandler data.ConnectionStatusChange, Sub(status) statuses.Add(status)
        AddHandler data.ConnectionCompleted, Sub(success) completed += 1

        Assert.Equal("", data.CreateMySqlCommand("CREATE TABLE Person (Name TEXT)", New SqlClient.SqlConnection(DataAccess.OCH_CONNECTION_STRING)))
        Assert.Equal("", data.CreateMySqlCommand("INSERT INTO Person VALUES ('Ann'), ('Bob')", New SqlClient.SqlConnection(DataAccess.OCH_CONNECTION_STRING)))

        Dim errorString As String = ""
        Dim ds As DataSet = data.CreateMyDataSet("SELECT Name FROM Person ORDER BY Name", "People", errorString)
        Assert.Equal({"Ann", "Bob"}, ds.Tables("People").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))))
        ' The handlers are attached before the two commands, so these counts show that only
        ' CreateMyDataSet raised the events: one status message and one completion.
        Assert.Equal({"Connecting to SQL Server"}, statuses)
        Assert.Equal(1, completed)

        ' A failed load returns Nothing and writes the reason into errorString, which is passed by
        ' reference.
        Assert.Null(data.CreateMyDataSet("", "People", errorString))
        Assert.Contains("bad input data", errorString)
        Assert.Null(data.CreateMyDataSet("SELECT * FROM Missing", "People", errorString))
        Assert.Contains("Missing", errorString)
        ' A failed statement closes the connection, so the next call on it can open it again.
        Dim connection As New SqlClient.SqlConnection(DataAccess.OCH_CONNECTION_STRING)
        ' A failed command returns a message prefixed with the method name instead of throwing.
        Assert.StartsWith("Error in CreateMySqlCommand", data.CreateMySqlCommand("DROP TABLE Missing", connection))
        Assert.Equal("", data.CreateMySqlCommand("DROP TABLE Person", connection))
        File.Delete(dbFile)
    End Sub
End Class
