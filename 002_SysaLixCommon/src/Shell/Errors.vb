' Message text for Shell.Utils; StartAppAndWait_1 opens its start-failure error.
Namespace Shell
    Public Class Errors


        Public KillProcess_1 As String = "ваше_описание_ошибки, детали ошибки, см. в окне Системные ошибки"

        Public Shared StartAppAndWait_1 As String = "Блокировано"

    End Class
End Namespace
