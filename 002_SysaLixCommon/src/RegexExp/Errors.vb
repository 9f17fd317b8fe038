' Holds one fixed Russian error message in a public field.
Namespace RegexExp

  Public Class Errors

    Public GetOneMatchByNumber_1 As String = "ваше_описание_ошибки, детали ошибки, см. в окне Системные ошибки"

    Sub New()

    End Sub

  End Class

End Namespace
