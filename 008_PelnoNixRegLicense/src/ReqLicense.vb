' Creates license request files and imports license files for a licensed product, as a form built
' on frmValidate. CreateLicense stores the licensee's names, then ProcessManualNewReg takes a
' serial from the form's generator, builds a second generator aimed at a .req file under the
' common documents folder, attaches the public half of a machine-store RSA key and writes the
' request. ImportLicense runs the base Import and keeps its result, which ValidKeyInfo reports.
Imports PelnoNix.BaseRegLicense
Imports SysaLix.Common.Logger
Imports SysaLix.Common.Constants
Imports System.IO
Imports SysaLix.Common.Shell
Imports SysaLix.Common.Helper

<System.Runtime.InteropServices.Guid("C75BC233-0FD2-47c5-A585-19CAB6B4B8A4")>
<System.ComponentModel.LicenseProvider(GetType(RegistryLicenseProvider))>
Public Class ReqLicense
    Inherits frmValidate

    ''' <summary>
    ''' Set only by ImportLicense, so ValidKeyInfo is False until an import succeeds.
    ''' </summary>
    Private isValidImport As Boolean = False
    Private txtFirstName As String = ""
    Private txtLastName As String = ""
    Private txtCompany As String = ""
    Private txtSerial As String = ""

    Public Overrides Function ValidKeyInfo() As Boolean
        Return Me.isValidImport
    End Function

    Public Sub New(ByVal ShowWelcome As Boolean, ByVal LicensedObject As BaseRegLicense.ILicensedObject)
        MyBase.New(LicensedObject)
        If Not Me.LicensedObject Is Nothing Then
            Me.Text = Me.Text & " for " & LicensedObject.Product
        End If
        ' This generator is used for serial generation, while each request gets its own generator
        ' with a file path.
        Me.Generator = New LicenseGenerator("", Me.LicensedObject.KeyFilePath, _
                                              Me.LicensedObject.RegKeyPath, enmRegHive.LocalMachine)
    End Sub

    ''' <summary>
    ''' Reads and writes pass straight to the base class's Generator.
    ''' </summary>
    Public Overridable Shadows Property Generator() As LicenseGenerator
        Get
            Return MyBase.Generator
        End Get
        Set(value As LicenseGenerator)
            MyBase.Generator = value
        End Set
    End Property

    ''' <summary>
    ''' Exceptions become a message box and False, but ProcessManualNewReg already reports and
    ''' swallows its own errors.
    ''' </summary>
    Public Function CreateLicense(firstName As String, lastName As String, company As String,
                                          Optional ByVal isCreateEmail As Boolean = True, Optional ByRef license As String = "", Optional ByRef request As String = "") As Boolean
        Try
            Me.txtFirstName = firstName
            Me.txtLastName = lastName
            Me.txtCompany = company
            Return (Me.ProcessManualNewReg(isCreateEmail, license, request))
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

    Public Function ImportLicense(licenseFile As String, Optional ByRef licInfo As String = "") As Boolean
        Me.isValidImport = Me.Import(licenseFile)
        licInfo = Generator.Licensee
        Return (Me.isValidImport)
    End Function

    ''' <summary>
    ''' A non-empty license passed in marks the call as clipboard mode, which returns before the
    ''' folder is opened. Empty names give False with nothing written.
    ''' </summary>
    Protected Overridable Function ProcessManualNewReg(Optional ByVal isCreateEmail As Boolean = True, Optional ByRef license As String = "", Optional ByRef request As String = "") As Boolean
        If Me.txtFirstName <> "" And Me.txtLastName <> "" And Me.txtCompany <> "" Then
            Dim isClipboard As Boolean = False
            If license <> "" Then
                isClipboard = True
            End If

            Try
                Dim generatorFilePath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments), (Me.LicensedObject.Product & "\License\"))
                generatorFilePath = Path.Combine(generatorFilePath, SafeFileName(String.Concat(Me.LicensedObject.Product, "@LR_", txtCompany, "_", txtFirstName, "_", txtLastName) & ".req"))

                Dim requestGenerator As New LicenseGenerator(generatorFilePath, Me.LicensedObject.KeyFilePath, Me.LicensedObject.RegKeyPath, enmRegHive.LocalMachine)
                requestGenerator.FirstName = Me.txtFirstName
                requestGenerator.LastName = Me.txtLastName
                requestGenerator.Company = Me.txtCompany
                ' The serial comes from the form's generator with the latest possible date and is
                ' copied into the request.
                Me.Generator.GenerateSerial(Date.MaxValue, 0)
                txtSerial = Me.Generator.SerialNumber
                requestGenerator.SerialNumber = txtSerial
                requestGenerator.Product = Me.LicensedObject.Product
                requestGenerator.LicenseID = Me.LicensedObject.ID
                requestGenerator.EndLicenseFileName = Path.GetFileName(Me.LicensedObject.LicenseFilePath)
                ShowError("HW for generating license: " & requestGenerator.DriveID, MessageType.Information, False, False, False)
                Dim r As System.Security.Cryptography.RSACryptoServiceProvider = Nothing
                ' The container name is built from the product and ID, so on this machine a later
                ' request for the same product reuses the persisted key instead of a new one.
                Dim ContainerName As String = String.Concat("LanvaVel Solutions.", Me.LicensedObject.Product, ".", Me.LicensedObject.ID.ToString())
                Dim cparam As New Security.Cryptography.CspParameters(1, Nothing, ContainerName)
                cparam.KeyNumber = Security.Cryptography.KeyNumber.Exchange
                cparam.Flags = Security.Cryptography.CspProviderFlags.UseMachineKeyStore
                Try
                    ' Opening a machine-level key store can fail without enough rights, hence the
                    ' message about admin rights.
                    r = New Security.Cryptography.RSACryptoServiceProvider(cparam)
                Catch ex As Exception
                    Throw New Exception("Error generating license request." & vbCrLf & ex.Message & vbCrLf & _
                                        "You need Admin rights to works with program")
                End Try

                ' False exports only the public key parameters.
                requestGenerator.LicenseKeyXML = r.ToXmlString(False)
                r.Clear()

                license = requestGenerator.GenerateLicenseFile(request)
                If isClipboard Then
                    Return True
                End If
                ' Opens the folder that holds the new request file.
                ExecuteFile(Path.GetDirectoryName(generatorFilePath), WindowStyle.Normal)
                Return True
            Catch ex As Exception
                ShowError("Error generating license request." & vbCrLf & ex.Message, MessageType.Errors, True, True, True)
                Return False
            End Try
        End If
        Return False
    End Function

End Class
