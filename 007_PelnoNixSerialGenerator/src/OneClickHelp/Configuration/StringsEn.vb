' Supplies English user-interface text as shared fields (captions, error prefixes and tooltips),
' so code reads them without creating an instance.
Namespace OneClickHelp.Configuration
Public Class StringsEn
	Public Shared ErrorIn As String = "Error in "
	Public Shared Errors As String = "Error! "
	Public Shared ErrorDetails As String = "the data at the moment of a error "
	Public Shared btnLoad As String = "..."
	''' <summary>
	''' Fields prefixed TT hold tooltip text for the control or routine named after the prefix.
	''' </summary>
	Public Shared TTbtnLoad As String = "Load config file"
	''' <summary>
	''' In captions, the ampersand marks the next letter as the access key, so Alt+E triggers Exit
	''' and Alt+S triggers Save.
	''' </summary>
	Public Shared btnClose As String = "&Exit"
	Public Shared TTbtnClose As String = "To close the application with check that there were changes"
	Public Shared btnSave As String = "&Save"
	Public Shared TTbtnSave As String = "Save config file"
	Public Shared txtConfigFile As String = ""
	Public Shared TTtxtConfigFile As String = "This file will open in notepad at DoubleClique"

    Public Shared TTLoadConfiguration As String = "Load the Xml Configuration document and populate our project"
    Public Shared TTSaveConfiguration As String = "Save config file"
    Public Shared TTfrmPropertyGrid_Load As String = "Form load"
    Public Shared TTPropertyGrid As String = "Work with project file"
End Class
End Namespace
