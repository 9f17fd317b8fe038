' Keeps shared fragments for Helper error messages: an error prefix, a details label, and Russian
' titles describing codepage 1251/8859 string conversion, appending one array's strings to
' another, reading a version from a PAD file, and converting bytes to a string.
Namespace Helper
Public Class Stringss
    Friend Shared ErrorIn As String = "Ошибка в "
    Friend Shared Errors As String = "Ошибка! "
    Friend Shared ErrorDetails As String = "данные в момент ошибки"

    Friend Shared TTConvert1251To8859 As String = "Преобразование строки из 1251 в 8859 или обратно"
    Friend Shared TTAddArray As String = "Строки из второго массива добавляются к первому массиву"
    Friend Shared TTGetVersionFromPAD As String = "Из Portable Application Description файла выделяет версию программы"

    Friend Shared TTBytesToString1 As String = "Массив байт преоюразую в строку."
End Class
End Namespace
