Imports System.IO
Imports System.Xml.Linq

''' <summary>
''' License form of a licensed object: imports a license file and tells whether a valid one is stored.
''' </summary>
Public Class frmValidate
    Inherits System.Windows.Forms.Form

    Public ReadOnly LicensedObject As ILicensedObject

    Public Overridable Property Generator As LicenseGenerator

    Public Sub New(ByVal licensedObject As ILicensedObject)
        MyBase.New()
        Me.LicensedObject = licensedObject
        Me.Text = "License"
    End Sub

    ''' <summary>True when a license stored by Import is valid on this machine.</summary>
    Public Overridable Function ValidKeyInfo() As Boolean
        Return Generator IsNot Nothing AndAlso Generator.StoredLicenseIsValid(LicensedObject.ID)
    End Function

    ''' <summary>
    ''' Reads a license file; only one whose unexpired serial checks for its licensee and the product's ID,
    ''' made for this machine's disk id, is stored (a copy at LicenseFilePath, values under RegKeyPath).
    ''' </summary>
    ''' <returns>True when the license was stored</returns>
    Public Function Import(ByVal licenseFile As String) As Boolean
        Try
            If Not File.Exists(licenseFile) Then Return False
            Dim license As XElement = XElement.Load(licenseFile)
            Dim licensee As String = CStr(license.Element("Licensee")) & ""
            Dim serial As String = CStr(license.Element("SerialNumber")) & ""
            If Not Generator.IsValidLicense(licensee, serial, CStr(license.Element("DriveID")) & "", LicensedObject.ID) Then Return False
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(LicensedObject.LicenseFilePath)))
            File.Copy(licenseFile, LicensedObject.LicenseFilePath, True)
            Generator.StoreLicense(licensee, serial)
            Return True
        Catch ex As Exception
            SysaLix.Common.Logger.Wrapper.ShowError("Error importing license " & licenseFile & vbCrLf & SysaLix.Common.Logger.FixIt.ErrorDetails(ex), SysaLix.Common.Constants.MessageType.Errors, False, False, False)
            Return False
        End Try
    End Function
End Class
