' Holds message text for the IO namespace as plain, writable string fields with no methods. Errors
' keeps error messages and Strings keeps labels and descriptions.
Option Strict On

Imports System.IO


Namespace IO
    ''' <summary>
    ''' The Public fields are instance members, so reading them needs an Errors object. The Friend
    ''' Shared fields are read through the class, and only from inside this assembly.
    ''' </summary>
    Public Class Errors
        Public CopyFile_1 As String = "ваше_описание_ошибки, детали ошибки, см. в окне Системные ошибки"
        Public GetStatusFile_1 As String = "ваше_описание_ошибки, детали ошибки, см. в окне Системные ошибки"
        Public ReplaceInFile_1 As String = "ваше_описание_ошибки, детали ошибки, см. в окне Системные ошибки"
        Public WriteFile_1 As String = "ваше_описание_ошибки, детали ошибки, см. в окне Системные ошибки"
        Public StringBuilderToFile_1 As String = "ваше_описание_ошибки, детали ошибки, см. в окне Системные ошибки"
        Public GetFileSize_1 As String = "ваше_описание_ошибки, детали ошибки, см. в окне Системные ошибки"
        Friend Shared WriteFile_2 As String = "ваше_описание_ошибки"
        Friend Shared OpenFileWithParameters_1 As String = "ваше_описание_ошибки"
    End Class


    ''' <summary>
    ''' Every field is Friend Shared, so there is one copy for the whole assembly, and any
    ''' assignment changes it for every reader.
    ''' </summary>
    Public Class Strings
        Friend Shared ErrorIn As String = "Error in "
        ''' <summary>
        ''' Inside Strings, this field's name hides the sibling Errors class, so code here must
        ''' refer to that class as IO.Errors.
        ''' </summary>
        Friend Shared Errors As String = "Error! "
        Friend Shared ErrorDetails As String = "data at the moment of an error"
        Friend Shared TTWriteFile As String = "Write a line in a file. If the file exist, all contents is replaced with line, else file is created"
        Friend Shared TTOpenFileWithParameters As String = "Open a File by specifying specific parameters"
    End Class
End Namespace
