' Stand-in for SQL Server's client (System.Data.SqlClient) where no SQL Server can be had, such as
' Linux under Mono. SysaLix.DataAccess's SqlClient.* names bind to this root namespace, and the SQL
' runs on SQLite through Mono.Data.Sqlite, so the connection string is SQLite's: "Data Source=<file>".
Imports Mono.Data.Sqlite

Public Class SqlConnection
    Friend ReadOnly Sqlite As SqliteConnection

    Public Sub New(ByVal connectionString As String)
        Sqlite = New SqliteConnection(connectionString)
    End Sub

    Public Sub Open()
        Sqlite.Open()
    End Sub

    Public Sub Close()
        Sqlite.Close()
    End Sub
End Class

Public Class SqlCommand
    Friend ReadOnly Sqlite As SqliteCommand

    Public Sub New(ByVal cmdText As String, ByVal connection As SqlConnection)
        Me.Connection = connection
        Sqlite = New SqliteCommand(cmdText, connection.Sqlite)
    End Sub

    Public ReadOnly Property Connection As SqlConnection

    Public Function ExecuteNonQuery() As Integer
        Return Sqlite.ExecuteNonQuery()
    End Function
End Class

Public Class SqlDataAdapter
    Private ReadOnly sqlite As SqliteDataAdapter

    Public Sub New(ByVal selectCommand As SqlCommand)
        sqlite = New SqliteDataAdapter(selectCommand.Sqlite)
    End Sub

    Public Function Fill(ByVal dataSet As DataSet) As Integer
        Return sqlite.Fill(dataSet)
    End Function

    Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
        Return sqlite.Fill(dataSet, srcTable)
    End Function
End Class
