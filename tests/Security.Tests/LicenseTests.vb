Imports System.ComponentModel
Imports System.IO
Imports Microsoft.Win32
Imports PelnoNix.BaseRegLicense
Imports PelnoNix.RegLicense
Imports PelnoNix.SerialGenerator
Imports Xunit

''' <summary>A licensed program's object, handed to the license form as the program does.</summary>
Friend Class TestProduct
    Implements ILicensedObject
    ''' <summary>
    ''' Folder is a random directory under the temp path, created by the constructor.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' The dot of the random file name is removed, so the name is plain text usable in both a
    ''' folder name and a registry path.
    ''' </summary>
    Private ReadOnly productName As String = "SecurityTest" & Path.GetRandomFileName().Replace(".", "")
    Private ReadOnly productID As Guid = Guid.NewGuid()

    Public Sub New()
        Directory.CreateDirectory(Folder)
        ' The key file holds the same text the tests later pass to CreateSerial, so serials made
        ' there are tied to this product's key.
        File.WriteAllText(KeyFilePath, "the program's own private key")
    End Sub
    Public ReadOnly Property Product As String Implements ILicensedObject.Product
        Get
            Return productName
        End Get
    End Property
    Public ReadOnly Property ID As Guid Implements ILicensedObject.ID
        Get
            Return productID
        End Get
    End Property
    Public ReadOnly Property KeyFilePath As String Implements ILicensedObject.KeyFilePath
        Get
            Return Path.Combine(Folder, "key.txt")
        End Get
    End Property
    Public ReadOnly Property RegKeyPath As String Implements ILicensedObject.RegKeyPath
        Get
            ' This path is looked up under HKEY_LOCAL_MACHINE by LicenseTests.Refused.
            Return "SOFTWARE\SecurityTests\" & productName
        End Get
    End Property
    Public ReadOnly Property LicenseFilePath As String Implements ILicensedObject.LicenseFilePath
        Get
            Return Path.Combine(Folder, "installed.lic")
        End Get
    End Property
End Class

''' <summary>
''' Sharing the "Wrapper" collection with LoggingTests makes xUnit run these classes one after the
''' other, never in parallel.
''' </summary>
<Collection("Wrapper")>
Public Class LicenseTests
    ''' <summary>
    ''' Returns True only when nothing is stored anywhere: no license file, no registry key, and
    ''' ValidKeyInfo is False. AndAlso stops at the first stored item it finds.
    ''' </summary>
    Private Shared Function Refused(form As ReqLicense, product As TestProduct) As Boolean
        Return Not File.Exists(product.LicenseFilePath) AndAlso Registry.LocalMachine.OpenSubKey(product.RegKeyPath) Is Nothing _
            AndAlso Not form.ValidKeyInfo()
    End Function

    <Fact>
    Public Sub CreateLicenseWritesTheRequestAndImportRefusesWhatIsNoValidLicense()
        Dim product As New TestProduct
        Using form As New ReqLicense(False, product)
            Dim license As String = "text wanted back"
            Dim request As String = ""
            ' On input, license holds placeholder text. After the call it holds the request text,
            ' and request holds the path written.
            Assert.True(form.CreateLicense("John", "Smith", "ACME", False, license, request))

            ' The request goes to a relative folder named after the product, with the file named
            ' "<product>@LR_<company>_<first>_<last>.req". Both paths are passed through
            ' GetFullPath, so relative and absolute forms compare equal.
            Dim expected As String = Path.Combine(product.Product & "\License\", product.Product & "@LR_ACME_John_Smith.req")
            Assert.Equal(Path.GetFullPath(expected), Path.GetFullPath(request))
            Assert.Equal(File.ReadAllText(request), license)
            Dim xml As XElement = XElement.Parse(license)
            Assert.Equal("John", xml.<FirstName>.Value)
            Assert.Equal("Smith", xml.<LastName>.Value)
            Assert.Equal("ACME", xml.<Company>.Value)
            Assert.Equal(product.Product, xml.<Product>.Value)
            Assert.Equal(product.ID.ToString(), xml.<LicenseID>.Value)
            Assert.Equal(form.Generator.DriveID, xml.<DriveID>.Value)
            ' The key XML has the RSA modulus but no private exponent D, so the request carries
            ' only the public key.
            Assert.Contains("<Modulus>", xml.<LicenseKeyXML>.Value)
            Assert.DoesNotContain("<D>", xml.<LicenseKeyXML>.Value)
            ' The serial in the request must verify against the licensee text stored beside it.
            Assert.True(New SerialNumberGenerator().SerialDataIsValid(xml.<SerialNumber>.Value, xml.<Licensee>.Value))

            ' The request itself is no license: its serial is not made for the product.
            Dim info As String = ""
            ' Importing the request itself fails. Refused then confirms that the failed import
            ' stored nothing.
            Assert.False(form.ImportLicense(request, info))
            Assert.True(Refused(form, product))

            ' Nor is a license whose serial was altered.
            Dim serial As String = New SerialNumberGenerator().CreateSerial("the program's own private key", "John Smith", product.ID, Date.MaxValue, 0)
            xml.<Licensee>.Value = "John Smith"
            ' The last character is swapped: a trailing "0" becomes "1" and anything else becomes
            ' "0". The new serial therefore always differs from the one just made.
            xml.<SerialNumber>.Value = serial.Substring(0, serial.Length - 1) & If(serial.EndsWith("0"), "1", "0")
            Dim altered As String = Path.Combine(product.Folder, "altered.lic")
            xml.Save(altered)
            Assert.False(form.ImportLicense(altered))
            ' A path that does not exist is refused as well.
            Assert.False(form.ImportLicense(Path.Combine(product.Folder, "missing.lic")))
            Assert.True(Refused(form, product))

            ' Nor one whose serial has expired, nor any while the program's key file is missing.
            xml.<SerialNumber>.Value = New SerialNumberGenerator().CreateSerial("the program's own private key", "John Smith", product.ID, Date.Today.AddDays(-1), 0)
            Dim expired As String = Path.Combine(product.Folder, "expired.lic")
            xml.Save(expired)
            Assert.False(form.ImportLicense(expired))
            ' Once the key file is deleted, the same expired license is checked again and must
            ' still be refused.
            File.Delete(product.KeyFilePath)
            Assert.False(form.ImportLicense(expired))
            Assert.True(Refused(form, product))
            ' Removes the relative product folder that CreateLicense wrote into.
            Directory.Delete(product.Product, True)
        End Using
    End Sub

    <Fact>
    Public Sub CreateLicenseWithAnEmptyNameWritesNothing()
        Dim product As New TestProduct
        Using form As New ReqLicense(False, product)
            ' An empty last name makes CreateLicense return False. The next line checks that no
            ' product folder was created.
            Assert.False(form.CreateLicense("John", "", "ACME", False, "x"))
            Assert.False(Directory.Exists(product.Product))
        End Using
    End Sub

    <Fact>
    Public Sub LicenseManagerRefusesWhileNothingIsStored()
        ' Validate must throw LicenseException both for the type alone and for a live instance
        ' while no license is stored.
        Assert.Throws(Of LicenseException)(Sub() LicenseManager.Validate(GetType(ReqLicense)))
        Using form As New ReqLicense(False, New TestProduct)
            Assert.Throws(Of LicenseException)(Sub() LicenseManager.Validate(GetType(ReqLicense), form))
        End Using
    End Sub
End Class
