' Text pieces that Crypto.CreateHash and Crypto.GetHashSha512 join into their exception messages:
' an error prefix, a details label and a one-line method description.
Namespace Security
Public Class Strings
    Public Shared ErrorIn As String = "Ошибка в "
    Public Shared Errors As String = "Ошибка! "
    Public Shared ErrorDetails As String = "данные в момент ошибки "

    Friend Shared TTCreateHash As String = "Возвращает hash SHA1 base64 виде"

    Friend Shared TTGetHashSha512 As String = "Возвращает hash Sha512 в base64 виде"

    Friend Shared TTAddFileSecurity As String = ""
End Class
End Namespace
