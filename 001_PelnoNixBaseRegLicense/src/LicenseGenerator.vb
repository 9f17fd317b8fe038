Imports System.IO
Imports System.Xml.Linq
Imports Microsoft.Win32
Imports PelnoNix.SerialGenerator

''' <summary>
''' Makes the serial and the request file of a license, and checks a license against this machine.
''' A request or license file is XML: &lt;License&gt; with FirstName, LastName, Company, Licensee,
''' Product, LicenseID, SerialNumber, DriveID, EndLicenseFileName and LicenseKeyXML.
''' </summary>
Public Class LicenseGenerator
    Private ReadOnly filePath As String
    Private ReadOnly keyFilePath As String
    Private ReadOnly regKeyPath As String
    Private ReadOnly hive As enmRegHive
    Private m_driveID As String
    Private m_licensee As String = ""

    Public Property FirstName As String = ""
    Public Property LastName As String = ""
    Public Property Company As String = ""
    Public Property Product As String = ""
    Public Property LicenseID As Guid
    Public Property SerialNumber As String = ""
    Public Property EndLicenseFileName As String = ""
    ''' <summary>Public key of the machine's key pair.</summary>
    Public Property LicenseKeyXML As String = ""

    ''' <param name="filePath">Request file to write</param>
    ''' <param name="keyFilePath">File with the private key of serials</param>
    ''' <param name="regKeyPath">Registry key of the stored license</param>
    ''' <param name="hive">Registry hive of regKeyPath</param>
    Public Sub New(ByVal filePath As String, ByVal keyFilePath As String, ByVal regKeyPath As String, ByVal hive As enmRegHive)
        Me.filePath = filePath
        Me.keyFilePath = keyFilePath
        Me.regKeyPath = regKeyPath
        Me.hive = hive
    End Sub

    ''' <summary>This machine's disk id.</summary>
    Public ReadOnly Property DriveID As String
        Get
            If m_driveID Is Nothing Then m_driveID = New SysaLix.Common.WMI().GetWmiInfo().HddSn & ""
            Return m_driveID
        End Get
    End Property

    ''' <summary>Holder of the license; until a license is imported, this machine (its disk id).</summary>
    Public Property Licensee As String
        Get
            If m_licensee = "" Then Return DriveID
            Return m_licensee
        End Get
        Set(value As String)
            m_licensee = value
        End Set
    End Property

    ''' <summary>Makes SerialNumber for Licensee and LicenseID with the program's private key.</summary>
    Public Sub GenerateSerial(ByVal expire As Date, ByVal userData As Integer)
        SerialNumber = New SerialNumberGenerator().CreateSerial(PrivateKey(), Licensee, LicenseID, expire, userData)
    End Sub

    ''' <summary>Writes the request file at the generator's file path.</summary>
    ''' <param name="request">receives the path of the request file</param>
    ''' <returns>The text of the request file</returns>
    Public Function GenerateLicenseFile(ByRef request As String) As String
        Dim license As New XElement("License",
            New XElement("FirstName", FirstName),
            New XElement("LastName", LastName),
            New XElement("Company", Company),
            New XElement("Licensee", Licensee),
            New XElement("Product", Product),
            New XElement("LicenseID", LicenseID),
            New XElement("SerialNumber", SerialNumber),
            New XElement("DriveID", DriveID),
            New XElement("EndLicenseFileName", EndLicenseFileName),
            New XElement("LicenseKeyXML", LicenseKeyXML))
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(filePath)))
        license.Save(filePath)
        request = filePath
        Return File.ReadAllText(filePath)
    End Function

    ''' <summary>
    ''' True when the serial checks with the private key for the licensee and product and has not expired,
    ''' and the disk id is this machine's (which must be known).
    ''' </summary>
    Friend Function IsValidLicense(ByVal licensee As String, ByVal serial As String, ByVal licenseDriveID As String, ByVal productID As Guid) As Boolean
        Dim key As String = PrivateKey()
        Dim expire As Date
        If licensee = "" OrElse key = "" OrElse DriveID = "" OrElse licenseDriveID <> DriveID Then Return False
        Return New SerialNumberGenerator().ValidateSerial(serial, key, licensee, productID, expire) AndAlso expire >= Date.Today
    End Function

    Friend Sub StoreLicense(ByVal licensee As String, ByVal serial As String)
        Using key As RegistryKey = HiveKey().CreateSubKey(regKeyPath)
            key.SetValue("Licensee", licensee)
            key.SetValue("SerialNumber", serial)
            key.SetValue("DriveID", DriveID)
        End Using
        Me.Licensee = licensee
    End Sub

    ''' <summary>True when the license stored under the registry key is valid here; its licensee is then Licensee.</summary>
    Friend Function StoredLicenseIsValid(ByVal productID As Guid) As Boolean
        Using key As RegistryKey = HiveKey().OpenSubKey(regKeyPath)
            If key Is Nothing Then Return False
            Dim licensee As String = CStr(key.GetValue("Licensee", ""))
            If Not IsValidLicense(licensee, CStr(key.GetValue("SerialNumber", "")), CStr(key.GetValue("DriveID", "")), productID) Then Return False
            Me.Licensee = licensee
            Return True
        End Using
    End Function

    Private Function HiveKey() As RegistryKey
        If hive = enmRegHive.CurrentUser Then Return Registry.CurrentUser
        Return Registry.LocalMachine
    End Function

    Private Function PrivateKey() As String
        If Not File.Exists(keyFilePath) Then Return ""
        Return File.ReadAllText(keyFilePath).Trim()
    End Function
End Class
