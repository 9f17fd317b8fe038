' Supplies shared Russian message fragments (an error prefix, a details label and operation
' titles) that RSA concatenates into the exception messages it throws.
Namespace Encryption
Public Class Strings
    Friend Shared ErrorIn As String = "Ошибка в "
    Friend Shared Errors As String = "Ошибка! "
    Friend Shared ErrorDetails As String = "данные в момент ошибки "
    Friend Shared TTEncrypt As String = "Шифруем текст на публичном ключе"
    Friend Shared TTCreateKeyPair As String = "Создаем пару RSA ключей"
    Friend Shared TTDecrypt64 As String = "Декрептуем строку на основе RSA ключей"
End Class
End Namespace
