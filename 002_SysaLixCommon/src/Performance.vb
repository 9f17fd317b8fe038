Public Class Performance
    'смотрим разницу во времени, ms - это ms проверенные предидущий раз

    ' в ms у нас милисекунды
    Public Shared Function GetTimeDiff(ByVal timePrevious As Date, ByVal ms As Integer) As String

        Dim tsTimeElapsed As TimeSpan = Nothing
        ' timeNow keeps only the time of day to whole seconds. The millisecond parts are read
        ' from the same instant and compared below.
        Dim dateNow As Date = Now
        Dim timeNow As Date = dateNow.ToLongTimeString()
        Dim msNow As Integer = dateNow.Millisecond

        Try
            tsTimeElapsed = timeNow.Subtract(timePrevious)

            Dim strHour As String
            Dim strMinute As String
            Dim intSecond As Integer

            If tsTimeElapsed.Hours = 0 Then
                strHour = ""
            Else
                strHour = tsTimeElapsed.Hours & ":"
            End If

            If tsTimeElapsed.Minutes = 0 Then
                strMinute = ""
            Else
                strMinute = tsTimeElapsed.Minutes & ":"
            End If

            If tsTimeElapsed.Seconds = 0 Then
                intSecond = 0
            Else
                intSecond = tsTimeElapsed.Seconds
            End If

            Dim Millisecond As Integer
            ' ms is the millisecond part of the previous reading. Example: msNow 200 and ms 900
            ' give 1000 + 200 - 900 = 300 ms, and one second is borrowed.
            If msNow >= ms Then
                Millisecond = msNow - ms
            Else
                'конец начало
                Millisecond = 1000 + msNow - ms
                intSecond = intSecond - 1
                ' если секунды на нуле прошла минута и можно от минут одну отнять
                If intSecond < 0 Then
                    ' Borrowing from zero seconds wraps to 59 and takes one minute, or with zero
                    ' minutes one hour, leaving 59 minutes.
                    intSecond = 59
                    If strMinute <> "" Then
                        strMinute = (tsTimeElapsed.Minutes - 1) & ":"
                    ElseIf strHour <> "" Then
                        strHour = (tsTimeElapsed.Hours - 1) & ":"
                        strMinute = "59:"
                    End If
                End If
            End If

            ' Example: 1 min 5 s and 300 ms give "1:5сек. 300". Zero hours and minutes are left
            ' out, and seconds are not zero-padded.
            GetTimeDiff = strHour & strMinute & intSecond.ToString & "сек. " & Millisecond

        Catch ex As Exception
            Throw New Exception("Ошибка в Performance.GetTimeDiff (Вернуть разницу во времени между двумя датами)" & vbNewLine & _
                                "данные в момент ошибки" & vbNewLine & _
                                "timePrevious( Преидущее время как Date) = " & timePrevious.ToString & vbNewLine & _
                                "ms( Предидущее время миллисекунд ) = " & ms.ToString & vbNewLine & _
                                Common.Logger.FixIt.ErrorDetails(ex))
        End Try
    End Function

End Class
