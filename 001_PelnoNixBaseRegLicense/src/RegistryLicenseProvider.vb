Imports System.ComponentModel

''' <summary>
''' Grants a license to a license form only while the license that its Import stored is valid.
''' </summary>
Public Class RegistryLicenseProvider
    Inherits LicenseProvider

    ''' <summary>
    ''' Only an instance that is a frmValidate with a Generator can receive a license. Any other
    ''' instance, including Nothing, goes to the failure path below.
    ''' </summary>
    Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License
        Dim form As frmValidate = TryCast(instance, frmValidate)
        ' On success StoredLicenseIsValid sets Generator.Licensee from the registry, so the next
        ' line hands out the stored licensee rather than the disk id.
        If form IsNot Nothing AndAlso form.Generator IsNot Nothing AndAlso form.Generator.StoredLicenseIsValid(form.LicensedObject.ID) Then
            Return New RegistryLicense(form.Generator.Licensee)
        End If
        ' When allowExceptions is False, the caller gets Nothing instead of a LicenseException.
        If allowExceptions Then Throw New LicenseException(type, instance, "No valid license is stored for " & type.FullName)
        Return Nothing
    End Function

    ''' <summary>
    ''' The license key is just the licensee text, so Dispose has nothing to release.
    ''' </summary>
    Private Class RegistryLicense
        Inherits License
        Private ReadOnly key As String

        Public Sub New(ByVal key As String)
            Me.key = key
        End Sub

        Public Overrides ReadOnly Property LicenseKey As String
            Get
                Return key
            End Get
        End Property

        Public Overrides Sub Dispose()
        End Sub
    End Class
End Class
