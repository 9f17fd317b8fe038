' Holds error description texts whose names match Helper operations: DecToHex entries are instance
' fields, while the codepage, array, version and byte-conversion entries are shared Friend fields
' readable within the assembly.
Namespace Helper
Public Class Errors
    'Функция: DecToHex
    'Ошибка в кавычках ниже
    Public DecToHex_1 As String = "ваше_описание_ошибки, детали ошибки, см. в окне Системные ошибки"
    Public DecToHex_2 As String = "ваше_описание_ошибки, детали ошибки, см. в окне Системные ошибки"

    Friend Shared Convert1251To8859_1 As String = "ваше_описание_ошибки"
    Friend Shared AddArray_1 As String = "ваше_описание_ошибки"
    Friend Shared GetVersionFromPAD_1 As String = "ваше_описание_ошибки"

    Friend Shared BytesToString1_1 As String = "ваше_описание_ошибки, детали ошибки, см. в окне Системные ошибки"
End Class
End Namespace
