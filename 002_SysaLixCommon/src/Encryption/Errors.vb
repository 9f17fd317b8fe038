' Holds shared error message texts for the Encryption namespace, visible within the assembly
' through Friend fields.
Namespace Encryption
Public Class Errors
    Friend Shared ErrorText As String = "Ошибка! "
    Friend Shared DataErrors As String = "Ошибка в данных! "
    Friend Shared Encrypt_1 As String = "ваше_описание_ошибки"
    Friend Shared CreateKeyPair_1 As String = "ваше_описание_ошибки"
End Class
End Namespace
