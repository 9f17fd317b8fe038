' Shared message strings for the Security namespace; the Friend ones are visible only inside this
' assembly.
Namespace Security
Public Class Errors
    Public Shared i As String = "Ошибка! "

    Public Shared DataErrors As String = "Ошибка в данных! "

    Friend Shared CreateHash_1 As String = "ваше_описание_ошибки"

    Friend Shared CreateHash_2 As String = "ваше_описание_ошибки"

    Friend Shared GetHashSha512_1 As String = "ваше_описание_ошибки"
End Class
End Namespace
