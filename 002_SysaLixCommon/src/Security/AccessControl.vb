' Grants and revokes a single file access rule for a named account by reading a file's security
' descriptor, changing it in memory and writing it back. AddFileSecurity checks its arguments and
' wraps failures, while RemoveFileSecurity does neither, so its exceptions reach the caller as
' thrown. Example runs add then remove on one fixed path for the account "Все", printing progress
' and any exception to the console.
Imports System.IO
Imports system.Security.AccessControl
Imports SysaLix.Common.Logger

Namespace Security
Public Class AccessControl

    Public Sub Example()
        Try
            Dim file As String = "c:\ProgramData\Microsoft\Crypto\RSA\MachineKeys\5db1a64ca5dc3607f26182716fa54046_cdb4fa7a-ef94-41b4-b221-d7b1fbf4845f"
            Console.WriteLine("Adding access control entry for " & file)

            AddFileSecurity(file, "Все", FileSystemRights.ReadAndExecute, AccessControlType.Allow)

            Console.WriteLine("Removing access control entry from " & file)

            RemoveFileSecurity(file, "Все", FileSystemRights.ReadAndExecute, AccessControlType.Allow)

            Console.WriteLine("Done.")
        Catch e As Exception
            Console.WriteLine(e)
        End Try
    End Sub

    Public Shared Function AddFileSecurity(ByVal fileName As String, ByVal account As String, ByVal rights As FileSystemRights, ByVal controlType As AccessControlType) As Boolean
        ' Nothing, an empty name or a missing file returns False without touching the file's
        ' security.
        If fileName Is Nothing OrElse account Is Nothing OrElse fileName = "" OrElse account = "" OrElse File.Exists(fileName) = False Then
            Return False
        End If

        Try
            Dim fSecurity As FileSecurity = File.GetAccessControl(fileName)

            Dim newRule As New FileSystemAccessRule(account, rights, controlType)
            fSecurity.AddAccessRule(newRule)
            ' Without this write-back the new rule exists only in the in-memory FileSecurity
            ' object.
            File.SetAccessControl(fileName, fSecurity)
            Return True
        Catch ex As Exception
            Dim mName As String = Reflection.MethodBase.GetCurrentMethod().Name
            ' The method name comes from reflection, so the message reads "Errors in
            ' AddFileSecurity" followed by the FixIt.ErrorDetails text.
            Throw New Exception("Errors in " & mName & " - Error details: " & FixIt.ErrorDetails(ex))
        End Try
    End Function

    Public Sub RemoveFileSecurity(ByVal fileName As String, ByVal account As String, ByVal rights As FileSystemRights, ByVal controlType As AccessControlType)

        Dim fSecurity As FileSecurity = File.GetAccessControl(fileName)
        Dim newRule As New FileSystemAccessRule(account, rights, controlType)
        fSecurity.RemoveAccessRule(newRule)
        File.SetAccessControl(fileName, fSecurity)
    End Sub
End Class
End Namespace
