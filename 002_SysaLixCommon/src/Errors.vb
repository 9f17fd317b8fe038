''' <summary>
''' Public fields belong to each instance and need a New Errors object. Friend Shared fields are
''' read through the class name inside this assembly.
''' </summary>
Public Class Errors

    'Ошибка в кавычках ниже
    Public GetWmiInfo_1 As String = "ваше_описание_ошибки, детали ошибки, см. в окне Системные ошибки"

    'Ошибка в кавычках ниже
    Public PNPDeviceIDFromWin32_DiskDrive_1 As String = "ваше_описание_ошибки, детали ошибки, см. в окне Системные ошибки"

    'Функция: New
    'Ошибка в кавычках ниже
    Public New_1 As String = "ваше_описание_ошибки, детали ошибки, см. в окне Системные ошибки"

    Friend Shared GetOs_1 As String = "ваше_описание_ошибки"
    Friend Shared Win32_AccountSID_1 As String = "ваше_описание_ошибки, детали ошибки, см. в окне Системные ошибки"
End Class
