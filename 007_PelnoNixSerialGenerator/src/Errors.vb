''' <summary>
''' Holds one Russian error message text; reading it needs an Errors instance.
''' </summary>
Public Class Errors
    Public CreateKey_1 As String = "ваше_описание_ошибки, детали ошибки, см. в окне Системные ошибки"
End Class
