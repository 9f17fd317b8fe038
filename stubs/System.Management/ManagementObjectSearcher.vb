' Stand-in for Windows' WMI (System.Management) on machines without it, such as Linux under Mono.
' It answers the WQL that SysaLix.Common.WMI sends (SELECT * FROM class)
' from this machine's own facts, read when asked from /etc, /proc and /sys. A class with nothing
' to report here gives no instances; a class it does not know throws ManagementException.
Imports System.IO
Imports System.Text.RegularExpressions

Public Class ManagementObjectSearcher
   Private ReadOnly scope As String
   Private ReadOnly queryString As String

   Public Sub New(ByVal queryString As String)
      Me.New("root\cimv2", queryString)
   End Sub

   Public Sub New(ByVal scope As String, ByVal queryString As String)
      Me.scope = scope.Trim("\"c)
      Me.queryString = queryString
   End Sub

   Public Function [Get]() As ManagementObjectCollection
      Dim m As Match = Regex.Match(queryString, "^\s*SELECT\s+\*\s+FROM\s+(\w+)\s*$", RegexOptions.IgnoreCase)
      If Not m.Success Then Throw New ManagementException("Invalid query")
      Return New ManagementObjectCollection(Instances(m.Groups(1).Value))
   End Function

   Private Function Instances(ByVal className As String) As List(Of ManagementObject)
      Dim list As New List(Of ManagementObject)
      Select Case (scope & ":" & className).ToLowerInvariant()
         Case "root\cimv2:win32_operatingsystem"
            Dim caption As String = FindValue("/etc/os-release", "PRETTY_NAME=")
            If caption IsNot Nothing Then caption = caption.Trim(""""c, "'"c)
            Add(list, className, 0, "Caption", caption, "Version", Read("/proc/sys/kernel/osrelease"),
                "CSDVersion", Nothing, "OSArchitecture", If(Environment.Is64BitOperatingSystem, "64-bit", "32-bit"))

         Case "root\cimv2:win32_networkadapter"
            For Each dir As String In Directory.GetFileSystemEntries("/sys/class/net")
               ' The bus comes from the device's modalias ("pci:...", "virtio:..."); virtual adapters have none.
               Dim pnp As String = Read(dir & "/device/modalias")
               If pnp IsNot Nothing Then
                  pnp = pnp.Split(":"c)(0).ToUpperInvariant() & "\"
                  If File.Exists(dir & "/device/vendor") AndAlso File.Exists(dir & "/device/device") Then
                     pnp &= "VEN_" & Read(dir & "/device/vendor").Substring(2).ToUpperInvariant() &
                            "&DEV_" & Read(dir & "/device/device").Substring(2).ToUpperInvariant() & "\"
                  End If
                  pnp &= Path.GetFileName(dir)
               End If
               Dim mac As String = Read(dir & "/address")
               Add(list, className, 0, "PNPDeviceID", pnp,
                   "MACAddress", If(mac Is Nothing, Nothing, mac.ToUpperInvariant()))
            Next

         Case "root\cimv2:win32_useraccount"
            For Each f As String() In Fields("/etc/passwd")
               Add(list, className, 0, "Caption", Environment.MachineName & "\" & f(0), "Description", f(4).Split(","c)(0))
            Next

         Case "root\cimv2:win32_accountsid"
            ' Unix accounts carry no SID; they get Samba's S-1-22-1-uid (users) and S-1-22-2-gid (groups).
            For Each f As String() In Fields("/etc/passwd")
               Add(list, className, 2, "Element", PathOf("Win32_UserAccount", "Domain", Environment.MachineName, "Name", f(0)),
                   "Setting", PathOf("Win32_SID", "SID", "S-1-22-1-" & f(2)))
            Next
            For Each f As String() In Fields("/etc/group")
               Add(list, className, 2, "Element", PathOf("Win32_Group", "Domain", Environment.MachineName, "Name", f(0)),
                   "Setting", PathOf("Win32_SID", "SID", "S-1-22-2-" & f(2)))
            Next

         Case "root\cimv2:win32_logicaldisk"
            ' Mounts of file systems that sit on a block device; /proc/filesystems marks the others nodev.
            Dim diskFs As New List(Of String)
            For Each line As String In File.ReadAllLines("/proc/filesystems")
               If Not line.StartsWith("nodev") Then diskFs.Add(line.Trim())
            Next
            For Each mount As String() In Mounts()
               If diskFs.Contains(mount(2)) Then
                  Add(list, className, 1, "DeviceID", mount(1), "VolumeSerialNumber", FindValue("/run/udev/data/b" & mount(0), "E:ID_FS_UUID="))
               End If
            Next

         Case "root\microsoft\windows\storage:msft_disk"
            ' The boot disk is the one holding /boot, else the root file system.
            Dim bootDevice As String = Nothing
            For Each mount As String() In Mounts()
               If mount(1) = "/boot" OrElse (mount(1) = "/" AndAlso bootDevice Is Nothing) Then bootDevice = mount(0)
            Next
            For Each dir As String In Directory.GetFileSystemEntries("/sys/block")
               ' loop, ram and zram disks have no device behind them.
               If Not Directory.Exists(dir & "/device") Then Continue For
               Dim name As String = Path.GetFileName(dir)
               Dim boot As Boolean = (Read(dir & "/dev") = bootDevice)
               For Each part As String In Directory.GetDirectories(dir, name & "*")
                  If Read(part & "/dev") = bootDevice Then boot = True
               Next
               Add(list, className, 0, "BootFromDisk", boot,
                   "SerialNumber", If(Read(dir & "/serial"), Read(dir & "/device/serial")))
            Next

         Case "root\cimv2:win32_process"
            For Each p As Process In Process.GetProcesses()
               Try
                  Add(list, className, 0, "Name", p.ProcessName, "WorkingSetSize", p.WorkingSet64)
               Catch ex As InvalidOperationException
                  ' The process ended meanwhile.
               End Try
            Next

         Case Else
            Throw New ManagementException("Invalid class")
      End Select
      Return list
   End Function

   ''' <summary>
   ''' Adds an instance made of name/value pairs; the first keyCount pairs are its key, shown in its path
   ''' (only Win32_AccountSID's path is read, so the other classes give none).
   ''' </summary>
   Private Sub Add(ByVal list As List(Of ManagementObject), ByVal className As String, ByVal keyCount As Integer, ByVal ParamArray nameValues() As Object)
      Dim props As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
      For i As Integer = 0 To nameValues.Length - 1 Step 2
         props(CStr(nameValues(i))) = nameValues(i + 1)
      Next
      Dim keys(keyCount * 2 - 1) As Object
      Array.Copy(nameValues, keys, keys.Length)
      list.Add(New ManagementObject(PathOf(className, keys), props))
   End Sub

   ''' <summary>
   ''' \\machine\namespace:Class.Key="value",... with \ and " escaped inside the quotes.
   ''' </summary>
   Private Function PathOf(ByVal className As String, ByVal ParamArray keys() As Object) As String
      Dim pairs As New List(Of String)
      For i As Integer = 0 To keys.Length - 1 Step 2
         pairs.Add(keys(i) & "=""" & CStr(keys(i + 1)).Replace("\", "\\").Replace("""", "\""") & """")
      Next
      Return "\\" & Environment.MachineName & "\" & scope & ":" & className & "." & String.Join(",", pairs)
   End Function

   ''' <summary>
   ''' The file's text, trimmed; Nothing when it does not exist.
   ''' </summary>
   Private Shared Function Read(ByVal file As String) As String
      If Not IO.File.Exists(file) Then Return Nothing
      Return IO.File.ReadAllText(file).Trim()
   End Function

   ''' <summary>
   ''' The rest of the file's first line that starts with prefix; Nothing when there is none.
   ''' </summary>
   Private Shared Function FindValue(ByVal file As String, ByVal prefix As String) As String
      If Not IO.File.Exists(file) Then Return Nothing
      For Each line As String In IO.File.ReadAllLines(file)
         If line.StartsWith(prefix) Then Return line.Substring(prefix.Length)
      Next
      Return Nothing
   End Function

   ''' <summary>
   ''' The colon-separated fields of /etc/passwd or /etc/group, one array a line.
   ''' </summary>
   Private Shared Function Fields(ByVal file As String) As List(Of String())
      Dim list As New List(Of String())
      For Each line As String In IO.File.ReadAllLines(file)
         Dim f As String() = line.Split(":"c)
         If f.Length >= 4 Then list.Add(f)
      Next
      Return list
   End Function

   ''' <summary>
   ''' The mounts of /proc/self/mountinfo, each as {major:minor, mount point, file system type}.
   ''' </summary>
   Private Shared Function Mounts() As List(Of String())
      Dim list As New List(Of String())
      For Each line As String In IO.File.ReadAllLines("/proc/self/mountinfo")
         Dim sides As String() = line.Split(New String() {" - "}, StringSplitOptions.None)
         Dim f As String() = sides(0).Split(" "c)
         list.Add(New String() {f(2), f(4).Replace("\040", " "), sides(1).Split(" "c)(0)})
      Next
      Return list
   End Function
End Class
