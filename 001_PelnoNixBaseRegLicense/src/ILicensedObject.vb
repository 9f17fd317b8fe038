''' <summary>
''' The licensed program implements this and hands it to the license form.
''' </summary>
Public Interface ILicensedObject
    ''' <summary>Product name, used in the request file name and the key container.</summary>
    ReadOnly Property Product As String
    ''' <summary>Product code of the product's serials.</summary>
    ReadOnly Property ID As Guid
    ''' <summary>File holding the program's private key of serials.</summary>
    ReadOnly Property KeyFilePath As String
    ''' <summary>Registry key, under the generator's hive, where an imported license is stored.</summary>
    ReadOnly Property RegKeyPath As String
    ''' <summary>Where an imported license file is copied.</summary>
    ReadOnly Property LicenseFilePath As String
End Interface

Public Enum enmRegHive
    LocalMachine
    CurrentUser
End Enum
