' Gathers machine and current-user identification through WMI queries. GetWmiInfo fills one
' wmiInfo value step by step: the OS caption through GetOs, the OS version, the MAC of a PCI
' network adapter, the OS architecture, the current user's account entry, the serial of the volume
' on C:, and the boot disk's serial number. Several steps catch their own failures and append a
' line to errors so that the later steps still run. Any other exception reaches the outer Catch,
' which throws a new Exception instead of returning. GetOs, GetPeakWorkingSetSize and
' Win32_AccountSID are independent lookups that return an empty string when nothing matches.
Option Explicit On
Imports System.Management


Public Class WMI
   Public DriveLetter As String = "C:\"

   ''' <summary>
   ''' Returned by GetWmiInfo. A field whose lookup finds nothing stays Nothing, and errors gains
   ''' one CR/LF-prefixed line per recorded failure.
   ''' </summary>
   Public Structure wmiInfo
      Public Caption As String
      Public CSDVersion As String
      Public HddSn As String
      Public Version As String
      Public MACAddress As String
      Public volumeSerialC As String
      Public xBits As String

      Public UserAccountDescription As String
      Public UserAccountCaption As String
      Public errors As String
   End Structure
   Public Function GetWmiInfo() As wmiInfo
      Dim wmi_osi As New wmiInfo

      ' GetOs swallows its own exceptions and returns an empty string, so this step never reaches
      ' the outer handler.
      wmi_osi.Caption = GetOs()

      Try
         Dim objWMIService As ManagementObjectSearcher
         objWMIService = New ManagementObjectSearcher("Select * from Win32_OperatingSystem")
         For Each prop As ManagementObject In objWMIService.Get()
            ' If the property is Nothing, ToString throws; the empty Catch leaves the field unset
            ' and records no error.
            Try
               wmi_osi.CSDVersion = prop("CSDVersion").ToString
            Catch ex As Exception

            End Try
            ' This call has no local handler, so a failure here goes to the outer Catch and ends
            ' the whole method.
            wmi_osi.Version = prop("Version").ToString
         Next prop

         ' Takes the first adapter whose PNPDeviceID starts with PCI\ (IndexOf = 0): a value
         ' starting PCI\ matches, one starting ROOT\ does not. Adapters with no PNPDeviceID are
         ' skipped.
         objWMIService = New ManagementObjectSearcher("Select * From Win32_NetworkAdapter")
         For Each prop As ManagementObject In objWMIService.Get()
            If Not prop("PNPDeviceID") Is Nothing Then
               Try
                  If prop("PNPDeviceID").ToString.IndexOf("PCI\") = 0 Then
                     ' If the matching adapter has no MACAddress, ToString throws, the field is
                     ' reset to empty, an error is recorded, and the loop goes on to the next
                     ' adapter.
                     wmi_osi.MACAddress = prop("MACAddress").ToString
                     Exit For
                  End If
               Catch ex As Exception
                  wmi_osi.MACAddress = ""
                  wmi_osi.errors &= vbCrLf & "WMI.GetWmiInfo(GetMacAddress  - error!) " & ex.Message
               End Try
            End If
         Next prop

         objWMIService = New ManagementObjectSearcher("SELECT * FROM Win32_OperatingSystem")
         Try
            For Each prop As ManagementObject In objWMIService.Get()
               wmi_osi.xBits = prop("OSArchitecture").ToString
            Next prop
         Catch ex As Exception
            wmi_osi.errors &= vbCrLf & "WMI.GetWmiInfo(OSArchitecture  - error!) " & ex.Message
         End Try

         Dim USERDOMAIN As String = SysaLix.Common.IO.FilesAndDir.GetEnvironmentInfo("USERDOMAIN", "")
         Dim UserName As String = SysaLix.Common.IO.FilesAndDir.GetEnvironmentInfo("USERNAME", "")

         objWMIService = New ManagementObjectSearcher("SELECT * FROM Win32_UserAccount")
         Try
            For Each prop As ManagementObject In objWMIService.Get()
               If prop("Caption").ToString = USERDOMAIN & "\" & UserName Then
                  wmi_osi.UserAccountDescription = prop("Description").ToString
                  wmi_osi.UserAccountCaption = prop("Caption").ToString
                  Exit For
               End If
            Next prop
         Catch ex As Exception
            wmi_osi.errors &= vbCrLf & "WMI.GetWmiInfo(UserAccount  - error!) " & ex.Message
         End Try

         Dim objCIMService As ManagementObjectSearcher
         Dim disk As ManagementObject

         objCIMService = New ManagementObjectSearcher("Select * From Win32_LogicalDisk")
         Dim diskEnumerator As ManagementObjectCollection.ManagementObjectEnumerator = objCIMService.Get().GetEnumerator()
         diskEnumerator.Reset()
         diskEnumerator.MoveNext()
         disk = CType(diskEnumerator.Current, ManagementObject)
         ' Get() runs the query again. The first drive whose DeviceID starts with C: supplies
         ' volumeSerialC.
         For Each prop As ManagementObject In objCIMService.Get()
            disk = prop
            If Not disk("DeviceID") Is Nothing Then
               Try
                  If disk("DeviceID").ToString.IndexOf("C:") = 0 Then
                     wmi_osi.volumeSerialC = disk("VolumeSerialNumber").ToString
                     Exit For
                  End If
               Catch ex As Exception
                  ' The shown message includes every error gathered so far, not only this one.
                  Logger.Wrapper.ShowError("VolumeSerialC(wmi.error) " & wmi_osi.errors & vbCrLf & ex.Message, Constants.MessageType.Information, False, False, True)
                  wmi_osi.volumeSerialC = ""
                  wmi_osi.errors &= vbCrLf & "VolumeSerialC(wmi.error) " & ex.Message
               End Try
            End If
         Next
         Try
            ' A ManagementException, such as one for a missing namespace, empties HddSn. Other
            ' exception types go to the outer handler.
            objCIMService = New ManagementObjectSearcher("\root\Microsoft\Windows\Storage", "SELECT * FROM MSFT_Disk")
            For Each instance As ManagementObject In objCIMService.Get()
               ' With Option Strict off, the property is converted to a string for IsNullOrEmpty.
               ' A disk whose value is Nothing is skipped, and the first disk with True supplies
               ' SerialNumber.
               If Not String.IsNullOrEmpty(instance("BootFromDisk")) Then
                  If CBool(instance("BootFromDisk")) Then
                     wmi_osi.HddSn = CStr(instance("SerialNumber"))
                     Exit For
                  End If
               End If
            Next instance

         Catch ex As ManagementException
            wmi_osi.HddSn = ""
            wmi_osi.errors &= vbCrLf & "WMI.GetWmiInfo(GetSnHdd  - error!) " & ex.Message
         End Try

         ' This is reached only on the success path. Because the outer Catch always throws,
         ' callers never receive a partly filled value after an unhandled failure.
         GetWmiInfo = wmi_osi
      Catch ex As Exception
         ' The new Exception carries only a message text; the caught exception is not attached as
         ' InnerException.
         Throw New Exception("Error in WMI.GetWmiInfo )" & vbCrLf & "error details " & vbCrLf & Logger.FixIt.ErrorDetails(ex))
      End Try
   End Function
   Public Structure HardDrive
      Public model As String
      Public type As String
      Public serialNo As String
   End Structure

   Private Declare Ansi Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, _
                                                ByVal pVolumeNameBuffer As String, _
                                                ByVal nVolumeNameSize As Integer, _
                                                ByRef lpVolumeSerialNumber As Integer, _
                                                ByRef lpMaximumComponentLength As Integer, _
                                                ByRef lpFileSystemFlags As Integer, _
                                                ByVal lpFileSystemNameBuffer As String, _
                                                ByVal nFileSystemNameSize As Integer) As Integer
   ''' <summary>
   ''' Returns the Caption of the first Win32_OperatingSystem instance, or an empty string when the
   ''' query yields nothing or throws.
   ''' </summary>
   Public Shared Function GetOs() As String
      Try
         Dim objWMIService As ManagementObjectSearcher
         objWMIService = New ManagementObjectSearcher("Select * from Win32_OperatingSystem")
         For Each prop As ManagementObject In objWMIService.Get()
            Return prop("Caption").ToString
         Next prop

         Return ""
      Catch ex As Exception
         Return ""
      End Try
   End Function
   ''' <summary>
   ''' Matches the exact process Name, and the first match wins. WorkingSetSize is divided by 1024,
   ''' so 1,500,000 gives 1464.84375, formatted with the current culture's decimal separator and
   ''' followed by the suffix. Exceptions propagate to the caller.
   ''' </summary>
   Public Shared Function GetPeakWorkingSetSize(ByVal processName As String) As String
      Dim searcher As New System.Management.ManagementObjectSearcher("SELECT * FROM Win32_Process")
      For Each queryObj As Management.ManagementObject In searcher.Get()
         If processName = queryObj("Name").ToString Then
            Return CStr((CLng(queryObj("WorkingSetSize").ToString) / 1024#)) & " Кб."
         End If
      Next
      Return ""
   End Function

   Public Function Win32_AccountSID() As String
      Dim searcherSID As New System.Management.ManagementObjectSearcher("SELECT * FROM Win32_AccountSID")
      Try
         For Each queryObj As Management.ManagementObject In searcherSID.Get()
            ' IndexOf > 0 requires S-1-1-0 to appear after the first character of the object path.
            If queryObj.Path.ToString.IndexOf("S-1-1-0") > 0 Then
               Dim finder As New RegexExp.FindReplace(queryObj.Path.ToString)
               Dim nameEnd As Integer
               Dim accountName As String = finder.GetOneMatch("Name=\\"".*\\", False, RegexExp.FindReplace.regexExpOptions.CMWC) _
               .Replace("Name=\""", "")
               ' The Name=\" prefix is removed from the match and the rest is cut at its first
               ' backslash, so Name=\"ABC\\... yields ABC. With no backslash, IndexOf gives -1,
               ' Substring throws, and the Catch below handles it.
               nameEnd = accountName.IndexOf("\")
               Return accountName.Substring(0, nameEnd)
            End If
         Next
      Catch ex As Exception
         ' The failure is reported with this method's name, and execution then falls through to
         ' return an empty string.
         Dim methodName As String = System.Reflection.MethodBase.GetCurrentMethod().Name
         Logger.Wrapper.ShowError("Error In " & methodName & " " _
                   & vbCrLf & "details: " _
                   & Logger.FixIt.ErrorDetails(ex), Constants.MessageType.Errors, True, False, True)
      End Try

      Return ""
   End Function
End Class
