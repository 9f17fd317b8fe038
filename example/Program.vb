Imports System.IO
Imports PelnoNix.BaseRegLicense
Imports PelnoNix.RegLicense
Imports PelnoNix.SerialGenerator
Imports SysaLix.Common
Imports SysaLix.Common.Logger

''' <summary>The example's product, as a licensed program describes itself to the license form.</summary>
Class SampleProduct
    Implements ILicensedObject
    Public ReadOnly Property Product As String = "SampleProduct" Implements ILicensedObject.Product
    Public ReadOnly Property ID As Guid = New Guid("6A0E3C52-1B7D-4F38-9C21-5D84E0B7A913") Implements ILicensedObject.ID
    Public ReadOnly Property KeyFilePath As String = Path.GetFullPath("sample.key") Implements ILicensedObject.KeyFilePath
    Public ReadOnly Property RegKeyPath As String = "SOFTWARE\SampleProduct" Implements ILicensedObject.RegKeyPath
    Public ReadOnly Property LicenseFilePath As String = Path.GetFullPath("SampleProduct.lic") Implements ILicensedObject.LicenseFilePath
End Class

Module Program
    Sub Main()
        ' 007: a serial made and validated back.
        Dim productID As New Guid("6A0E3C52-1B7D-4F38-9C21-5D84E0B7A913")
        Dim generator As New SerialNumberGenerator
        Dim serial As String = generator.CreateSerial("sample private key", "John Smith", productID, New Date(2031, 1, 1), 5)
        Console.WriteLine("Serial: " & serial & ", valid: " & generator.ValidateSerial(serial, "sample private key", "John Smith", productID))

        ' 001/008: a license request; the program's private key of serials lies in its key file.
        File.WriteAllText("sample.key", "sample private key")
        Using form As New ReqLicense(False, New SampleProduct)
            Dim request As String = ""
            Console.WriteLine("License request made: " & form.CreateLicense("John", "Smith", "ACME", False, "text", request) & ", written to " & Path.GetFullPath(request))
        End Using

        ' 002: a message through the log-file sink switched on in Example.exe.config.
        Wrapper.ShowError("The example reports a message", Constants.MessageType.Information, False, False, False)
        Console.WriteLine("Log line: " & File.ReadAllLines("example.log").Last())

        ' 004: the facts of a photo file.
        File.WriteAllBytes("photo.jpg", New Byte(4095) {})
        Dim photo As New Photo.PhotoItem("photo.jpg")
        Console.WriteLine("Photo: " & photo.Name & ", " & photo.Size & ", " & photo.FullPath)
    End Sub
End Module
