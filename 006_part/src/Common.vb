''' <summary>
''' Holds shared path settings: the log file path is built by joining the all-users Documents
''' folder, the application folder, and its License subfolder.
''' </summary>
Module Common
    Public Const ApplicationFolderName As String = "ArtScope 2"
    Public PublicDocumentsPath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)
    Public LogFile As String = PublicDocumentsPath & "\" & ApplicationFolderName & "\License\" & ApplicationFolderName & ".log"
End Module
