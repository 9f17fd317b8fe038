''' <summary>
''' Facts of this program's assembly; the window shows its Version in the title.
''' </summary>
Public Class AssemblyInfo
    Public ReadOnly Version As String

    Public Sub New()
        Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
    End Sub
End Class
