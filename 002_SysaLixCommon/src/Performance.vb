Public Class Performance
    'смотрим разницу во времени, ms - это ms проверенные предидущий раз

    ' в ms у нас милисекунды
    Public Shared Function GetTimeDiff(ByVal timePrevious As Date, ByVal ms As Integer) As String

        Dim tsTimeEllapt As TimeSpan = Nothing
        ' timeNow keeps only the time of day to whole seconds. The millisecond parts are read
        ' from the same instant and compared below.
        Dim dateNow As Date = Now
        Dim timeNow As Date = dateNow.ToLongTimeString()
        Dim msNow As Integer = dateNow.Millisecond

        Try
            tsTimeEllapt = timeNow.Subtract(timePrevious)

            Dim strHour As String
            Dim strMinute As String
            Dim strSacond As Integer

            If tsTimeEllapt.Hours = 0 Then
                strHour = ""
            Else
                strHour = tsTimeEllapt.Hours & ":"
            End If

            If tsTimeEllapt.Minutes = 0 Then
                strMinute = ""
            Else
                strMinute = tsTimeEllapt.Minutes & ":"
            End If

            If tsTimeEllapt.Seconds = 0 Then
                strSacond = 0
            Else
                strSacond = tsTimeEllapt.Seconds
            End If

            Dim Millisecond As Integer
            ' ms is the millisecond part of the previous reading. Example: msNow 200 and ms 900
            ' give 1000 + 200 - 900 = 300 ms, and one second is borrowed.
            If msNow >= ms Then
                Millisecond = msNow - ms
            Else
                'конец начало
                Millisecond = 1000 + msNow - ms
                strSacond = strSacond - 1
                ' если секунды на нуле прошла минута и можно от минут одну отнять
                If strSacond < 0 Then
                    ' Borrowing from zero seconds wraps to 59 and takes one minute, or with zero
                    ' minutes one hour, leaving 59 minutes.
                    strSacond = 59
                    If strMinute <> "" Then
                        strMinute = (tsTimeEllapt.Minutes - 1) & ":"
                    ElseIf strHour <> "" Then
                        strHour = (tsTimeEllapt.Hours - 1) & ":"
                        strMinute = "59:"
                    End If
                End If
            End If

            ' Example: 1 min 5 s and 300 ms give "1:5сек. 300". Zero hours and minutes are left
            ' out, and seconds are not zero-padded.
            GetTimeDiff = strHour & strMinute & strSacond.ToString & "сек. " & Millisecond

        Catch ex As Exception
            Throw New Exception("Ошибка в Performance.GetTimeDiff (Вернуть разницу во времени между двумя датами)" & vbNewLine & _
                                "данные в момент ошибки" & vbNewLine & _
                                "timePrevious( Преидущее время как Date) = " & timePrevious.ToString & vbNewLine & _
                                "ms( Предидущее время миллисекунд ) = " & ms.ToString & vbNewLine & _
                                Common.Logger.FixIt.ErrorDetails(ex))
        End Try
    End Function

End Class
