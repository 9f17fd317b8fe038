Imports SysaLix.Common
Namespace Global.SysaLix


''' <summary>
''' Класс для работы с SQL
''' </summary>
Public Class DataAccess
    ''' <summary>
    ''' Строка подключения к SQL
    ''' </summary>
    Public Shared OCH_CONNECTION_STRING As String


    ''' <summary>
    ''' Set to True after the first successful fill. Later calls on the same instance then skip the
    ''' "Connecting to SQL Server" status event.
    ''' </summary>
    Protected DidPreviouslyConnect As Boolean = False

    ''' <summary>
    ''' Событие смены статуса подключения
    ''' </summary>
    Public Event ConnectionStatusChange(ByVal status As String)
    ''' <summary>
    ''' Событие оканчания подключение 
    ''' </summary>
    Public Event ConnectionCompleted(ByVal success As Boolean)

    ''' <summary>
    ''' Функция создания датасета
    ''' </summary>
    ''' <param name="sqlSring">SQL запрос</param>
    ''' <param name="table">Имя таблицы в датасете</param>
    ''' <param name="errorString">Ошибка</param>
    Public Function CreateMyDataSet( _
            ByVal sqlSring As String, _
            ByVal table As String, _
            ByRef errorString As String) As DataSet
        'Check input pareters
        If sqlSring Is Nothing OrElse table Is Nothing OrElse sqlSring = "" OrElse table = "" Then
            ' When the SQL text or table name is null or empty, the method returns Nothing with a
            ' message and raises no events.
            errorString = "CreateMyDataSet : bad input data."
            Return Nothing
        End If

        Dim dsMyDataSet As DataSet = Nothing
        Dim DidConnect As Boolean
        Dim continueConnection As Boolean
        If DidPreviouslyConnect = False Then RaiseEvent ConnectionStatusChange("Connecting to SQL Server")
        continueConnection = True
        ' The loop body runs only once: success sets continueConnection to False, and any
        ' exception returns from inside the Catch.
        While continueConnection
            Try
                Dim sqlCon As New SqlClient.SqlConnection(OCH_CONNECTION_STRING)
                Dim sqlCmd As New SqlClient.SqlCommand(sqlSring, sqlCon)

                ' The adapter is stored in the sdaTable field, so the last adapter created stays
                ' referenced after the method returns.
                sdaTable = New SqlClient.SqlDataAdapter(sqlCmd)
                dsMyDataSet = New DataSet
                If table.Length = 0 Then  ' this section require Tableadapter.Fill(DataSet)
                    sdaTable.Fill(dsMyDataSet)
                Else   ' This section require Tableadapter.Fill(DataSet, table)
                    ' Fill opens the closed connection itself and closes it again when done. The
                    ' named table receives the query's rows.
                    sdaTable.Fill(dsMyDataSet, table)
                End If
                continueConnection = False
                DidConnect = True
                DidPreviouslyConnect = True
                CreateMyDataSet = Nothing
                continueConnection = False
                ' Closing the connection again after Fill is harmless, because Close on a closed
                ' connection does nothing.
                sqlCon.Close()
            Catch ex As Exception
                ' usually handled in other update/delete/insert functions.
                Dim methodName As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
                ' The message includes the SQL text, the table name and the exception details from
                ' FixIt.ErrorDetails. On success errorString is left unchanged, so callers should
                ' test the returned DataSet for Nothing.
                errorString = "Error in  " & methodName & " " & vbCrLf & _
                    "details : sqlString  = " & sqlSring.ToString() & vbCrLf & _
                    "table = " & table.ToString() & vbCrLf & _
                    Common.Logger.FixIt.ErrorDetails(ex)
                ' Subscribers receive False on failure and True on success, and each call that
                ' passes the input check raises the event exactly once.
                RaiseEvent ConnectionCompleted(False)
                Return Nothing
            End Try
        End While
        RaiseEvent ConnectionCompleted(True)
        Return dsMyDataSet
    End Function


    ''' <summary>
    ''' DataAdapter
    ''' </summary>
    Dim sdaTable As SqlClient.SqlDataAdapter

    ''' <summary>
    ''' Выполнение Comand для SQL
    ''' </summary>
    ''' <param name="sqlQuery">SQL запрос</param>
    ''' <param name="connectionString">Строка SQL подключения</param>
    Public Function CreateMySqlCommand(ByVal sqlQuery As String, _
            ByVal connectionString As SqlClient.SqlConnection) As String
        ' Returns an empty string on success and error text on failure. The parameter named
        ' connectionString is the connection itself, and it must be closed on entry because Open
        ' throws on an already open connection.
        Try
            Dim cmd As SqlClient.SqlCommand
            cmd = New SqlClient.SqlCommand(sqlQuery, connectionString)

            cmd.Connection.Open()
            cmd.ExecuteNonQuery()
            cmd.Connection.Close()

            connectionString.Close()

            Return ""
        Catch ex As Exception
            ' The connection is also closed here, so it is released even when Open or
            ' ExecuteNonQuery fails.
            connectionString.Close()
            Return "Error in CreateMySqlCommand" & vbCrLf & _
                                "details :" & vbCrLf & _
                                "sqlQuery = " & sqlQuery.ToString() & vbCrLf & _
                                "сonnectionString = " & connectionString.ToString() & vbCrLf & _
                                vbCrLf & vbCrLf & Common.Logger.FixIt.ErrorDetails(ex)
        End Try
    End Function

End Class



End Namespace
