Namespace Logger
''' <summary>
''' Английские тексты формы ErrorForm; общие подписи и подсказки берутся из SysaLix.Common.Strings.
''' </summary>
Public Class StringsEn
    Inherits Global.SysaLix.Common.Strings

    Public Shared lblInformation As String = "Error information"
    Public Shared TTlblInformation As String = "What happened"
    Public Shared TTError As String = "Error"
End Class

''' <summary>
''' Английские тексты ошибок формы ErrorForm (из SysaLix.Common.Errors).
''' </summary>
Public Class ErrorsEn
    Inherits Global.SysaLix.Common.Errors
End Class
End Namespace
