''' <summary>
''' Holds caption and tooltip text for forms; names starting with TT are the tooltip paired with the
''' same-named caption, e.g. btnClose "&amp;Exit" and TTbtnClose "Close form". Const values are
''' copied into callers at compile time, while the Shared fields can be reassigned at run time.
''' </summary>
Public Class Strings

    Public Const AppConfigForm As String = "Edit config file"
    ''' <summary>
    ''' The &amp; marks the following letter as the keyboard access key.
    ''' </summary>
    Public Const btnClose As String = "&Exit"
    Public Const btnCopy As String = "Copy to Clipboard"
    Public Const btnLoad As String = "..."
    Public Const btnStackTrace As String = "Errors Stack"
    Public Const cmdUndo As String = "&Undo All"
    Public Const cmdUpdate As String = "&Update Item"
    Public Const lvSettings As String = _
        "Put the current selected key/value pair's values " & _
        "into the appropriate text boxes и найти комментарий для данного параметра"
    Public Const TTbtnClose As String = "Close form"
    Public Const TTbtnCopy As String = "Copy errors list to clipboard"
    Public Const TTbtnLoad As String = "Load selected XML config file"
    Public Const TTcmdUndo As String = "Restore old config file"
    Public Const TTcmdUpdate As String = "Update an existing item."
    ''' <summary>
    ''' Same text as lvSettings.
    ''' </summary>
    Public Const TTlvSettings As String = _
        "Put the current selected key/value pair's values " & _
        "into the appropriate text boxes и найти комментарий для данного параметра"
    Public Const btnSave As String = "&Save"
    Public Const TTbtnSave As String = "Save parameters to config file."
    Public Const btnClipboard As String = "Clipboard"
    Public Const TTbtnClipboard As String = "Список из AssemblyInfoListView поместиить в clipboard"
    ''' <summary>
    ''' The only instance field here; reading it needs a Strings object.
    ''' </summary>
    Public PNPDeviceIDFromWin32 As String = "Вернуть PNP диска"
    Public Shared TTbtnStackTrace As String = "Show error details"
    Public Shared lblHowtTo As String = "Что делать"
    Public Shared TTlblHowtTo As String = "Show tooltip - what to do."
    Friend Shared TTGetOs As String = "Получить версию операционной системы"

    Friend Shared Win32_AccountSID As String = ""
End Class
