Option Explicit On
Imports System.io.FileStream
Imports System.DirectoryServices
Imports System.Management
Imports Microsoft.Win32

Namespace DevEnv

  '*** табличка ошибок методов модуля
  Public Class Errors
    ''' <summary>
    ''' Per-method error texts for DevEnv. The fields are instance members, so reading them needs
    ''' an Errors object.
    ''' </summary>
    Public GetTestResults_1 As String = "ваше_описание_ошибки, детали ошибки, см. в окне Системные ошибки"
    Public Test_1 As String = "ваше_описание_ошибки, детали ошибки, см. в окне Системные ошибки"
    Public IsLicenseValid_1 As String = "ваше_описание_ошибки, детали ошибки, см. в окне Системные ошибки"
    '*** при необходимости необходимо увеличивать кол-во таких строк и соответствующих методов в стринге
  End Class
End Namespace
