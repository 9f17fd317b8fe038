''' <summary>
''' Builds the shared log file path inside a License subfolder of the machine-wide Public Documents
''' folder.
''' </summary>
Module Common
    Public Const ApplicationFolderName As String = "ArtScope 2"
    Public PublicDocumentsPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)
    ''' <summary>
    ''' Relies on PublicDocumentsPath being declared above, since module field initializers run in
    ''' textual order.
    ''' </summary>
    Public LogFile As String = PublicDocumentsPath & "\" & ApplicationFolderName & "\License\" & ApplicationFolderName & ".log"
End Module
