Imports System.Text
Imports System.Security.Cryptography

Friend Class LicenseKey

    ' The LicenseKey class is used to
    ' generate and evaluate license keys
    ' given data about a software product

    'Private Enums
    Private Enum MapFileChecksumErrors
        ‘CRC checksum was successfully computed
        CHECKSUM_SUCCESS = 0

        ‘Unable to open the file specified
        ‘Check to see that the buffer is pointing
        ‘to a valid file location
        CHECKSUM_OPEN_FAILURE = 1

        ‘Unable to map the created file into memory
        ‘Check the file to be sure that it is accessible
        ‘(check the path and the users permissions on that file)
        CHECKSUM_MAP_FAILURE = 2

        ‘Unable to return a viewing pointer to the mapped file
        ‘Check the file to be sure that it is accessible
        ‘(check the path and the users permissions on that file)
        CHECKSUM_MAPVIEW_FAILURE = 3

        ‘Unable to return the CRC even though the file was 
        ‘successfully mapped into memory
        CHECKSUM_UNICODE_FAILURE = 4
    End Enum

    Private Enum Segments

        iProdCode = 0         ‘The product code is subdivided into
        ‘four words which are spread over the key.
        iExpire = 1
        iProdCode2 = 2
        iUserData = 3
        iProdCode3 = 4
        iProdCode4 = 5
        iCRC = 6
        iCRC2 = 7

    End Enum
    ' User-defined type to specify 
    ' any two bits which should be 
    ' swapped inside a license key
    Private Structure TBits
        Dim iWord1 As Byte
        Dim iBit1 As Byte
        Dim iWord2 As Byte
        Dim iBit2 As Byte
    End Structure


    ' Private member variables to hold the 
    ' list of bits to be swapped, and the 
    ' number of swaps to be performed
    Private m_Bits() As TBits
    Private m_nSwaps As Integer

    ' Public method to create a key given private
    ' key string, licensee name, product GUID,
    ' license expire date, and product-specific user data.
    ' The license key will then be composed of the 
    ' hex segments made up from the product GUID values,
    ' the expire date and user values, key checksums
    ' for the parts of the key, and a final checksum 
    ' calculated for the finished key.
    ' Returns Nothing if some data wasn't provided
    Friend Function CreateKey(ByVal PrivateKey As String, ByVal Licensee As String, ByVal ProductCode As Guid, ByVal ExpireDate As Date, ByVal userdata As Integer) As String
        ' Require some licensee and private key info
        If PrivateKey Is Nothing OrElse Licensee Is Nothing OrElse PrivateKey = "" OrElse Licensee = "" Then Return Nothing

        ' Fill the struct with the info 
        Try

            ' Declare variables
            Dim keyCrc As Integer
            Dim i As Integer
            Dim pCode(7) As String
            Dim productCodePart(3) As Integer

            Dim padPC() As Byte = New Byte(3) {}
            Dim dBuff() As Byte = ProductCode.ToByteArray

            padPC(0) = dBuff(0)
            padPC(1) = dBuff(1)
            padPC(2) = dBuff(2)
            padPC(3) = dBuff(3)
            productCodePart(0) = BitConverter.ToInt32(padPC, Nothing)
            padPC(0) = dBuff(4)
            padPC(1) = dBuff(5)
            padPC(2) = dBuff(6)
            padPC(3) = dBuff(7)
            productCodePart(1) = BitConverter.ToInt32(padPC, Nothing)
            padPC(0) = dBuff(8)
            padPC(1) = dBuff(9)
            padPC(2) = dBuff(10)
            padPC(3) = dBuff(11)
            productCodePart(2) = BitConverter.ToInt32(padPC, Nothing)
            padPC(0) = dBuff(12)
            padPC(1) = dBuff(13)
            padPC(2) = dBuff(14)
            padPC(3) = dBuff(15)
            productCodePart(3) = BitConverter.ToInt32(padPC, Nothing)

            pCode(Segments.iProdCode) = HexWORD(productCodePart(0))
            pCode(Segments.iProdCode2) = HexWORD(productCodePart(1))
            pCode(Segments.iProdCode3) = HexWORD(productCodePart(2))
            pCode(Segments.iProdCode4) = HexWORD(productCodePart(3))
            ' Expire date segment
            If ExpireDate = #12:00:00 AM# Then ExpireDate = Date.MaxValue
            If ExpireDate = Date.MaxValue Then
                pCode(Segments.iExpire) = HexWORD(-1)
            Else
                pCode(Segments.iExpire) = HexWORD(ExpireDate.Subtract(#1/1/2000#).Days)
            End If

            pCode(Segments.iUserData) = HexWORD(userdata)


            ' Checksum of the key contents, including writer name
            ' (i.e. key content validity checksum)
            pCode(Segments.iCRC) = HexWORD(CRC(Encoding.Unicode.GetBytes(UCase(Licensee & pCode(Segments.iProdCode) & pCode(Segments.iProdCode2) & pCode(Segments.iProdCode3) & pCode(Segments.iProdCode4) & pCode(Segments.iExpire) & pCode(Segments.iUserData) & PrivateKey))))

            ' Swap the requested segment bits
            For i = 0 To m_nSwaps - 1
                SwapBit(m_Bits(i), pCode)
            Next i

            ' Checksum of the completed key
            ' (i.e. key validity checksum)
            keyCrc = CRC(Encoding.Unicode.GetBytes(Licensee.ToUpper & pCode(Segments.iProdCode) & pCode(Segments.iProdCode2) & pCode(Segments.iProdCode3) & pCode(Segments.iProdCode4) & pCode(Segments.iExpire) & pCode(Segments.iUserData) & pCode(Segments.iCRC)))
            pCode(Segments.iCRC2) = HexWORD(keyCrc)

            Dim strKey As New System.Text.StringBuilder()

            ' Write out the completed key segments
            ' (hex values without their "0x" prefix)
            ' separated by dashes.
            ' Trim the final dash.
            For i = 0 To Segments.iCRC2
                strKey.Append(pCode(i))
                strKey.Append("-"c)
            Next i
            strKey.Remove(strKey.Length - 1, 1)
            ' Assign the key and finish up
            Return strKey.ToString
        Catch ex As Exception
            Throw New Exception("Ошибка в LicenseKey.CreateKey (Summary_missing)" & vbCrLf & "данные в момент ошибки" & vbCrLf & "PrivateKey() = " & PrivateKey.ToString & vbCrLf & "Licensee( Имя стороны, кому эта лицензия создается) = " & Licensee.ToString & vbCrLf & "ProductCode() = " & ProductCode.ToString & vbCrLf & "ExpireDate() = " & ExpireDate.ToString & vbCrLf & "userdata() = " & userdata.ToString & vbCrLf & ex.ToString)
        End Try

    End Function


    ' Public method to test the validity of a
    ' completed key using the CRC value of 
    ' the completed key string
    Friend Function TestKey(ByVal LicenseKey As String, ByVal Licensee As String) As Boolean


        ' Function to test a completed license key
        ' in the LicenseKey string and containing
        ' information about the writer in the 
        ' Licensee string to determine its validity

        Dim KeySegs() As String = {}

        ' Validate original key string, checking for 
        ' appropriate format and length
        If SplitKey(LicenseKey, KeySegs) = False Then
            Return False
        End If

        ' Generate pre-swap CRC from the key
        Dim chkCRC2 As Integer = CRC(Encoding.Unicode.GetBytes(Licensee.ToUpper & KeySegs(0) & KeySegs(2) & KeySegs(4) & KeySegs(5) & KeySegs(1) & KeySegs(3) & KeySegs(6)))
        ' Compare it with the key's final checksum segment
        Return (chkCRC2 = SegmentValue(KeySegs(7)))


    End Function


    ' Public method to parse a complete key, evaluate it for
    ' its validity, and break it into its component
    ' data segments.  In addition to checking the 
    ' product code placed inside, ValidateKey 
    ' will verify that the UserData and Expires dates
    ' have not been tampered with.
    Friend Function ValidateKey(ByVal LicenseKey As String, ByVal PrivateKey As String, ByVal Licensee As String, ByVal ProductCode As Guid, Optional ByRef ExpireDate As Date = Nothing, Optional ByRef UserData As Integer = Nothing) As Boolean
        Dim chkInputCrc As Integer
        Dim i As Integer
        Dim pSeg() As String = {}

        If ExpireDate = #12:00:00 AM# Then ExpireDate = Date.MaxValue

        ' Validate original key string, checking for 
        ' appropriate format and length
        If SplitKey(LicenseKey, pSeg) = False Then
            Return False
        End If

        Dim CRC2 As Integer
        Dim prodCrc As Integer
        Dim dataCrc As Integer
        Dim keyCrc As Integer
        Dim pCode() As Integer
        CRC2 = CRC(Encoding.Unicode.GetBytes(Licensee.ToUpper & pSeg(Segments.iProdCode) & pSeg(Segments.iProdCode2) & pSeg(Segments.iProdCode3) & pSeg(Segments.iProdCode4) & pSeg(Segments.iExpire) & pSeg(Segments.iUserData) & pSeg(Segments.iCRC)))
        ' Short circuit bogus keys
        If CRC2 <> SegmentValue(pSeg(Segments.iCRC2)) Then
            Return False
        End If

        ' Swap the requested segment bits
        For i = 0 To m_nSwaps - 1
            SwapBit(m_Bits(i), pSeg)
        Next i

        ' Reconstruct the original product code 
        ' so we can check it against the key
        Dim dBuff(3) As Byte
        ReDim pCode(3)
        Dim pmCode() As Byte = ProductCode.ToByteArray()
        dBuff(0) = pmCode(0)
        dBuff(1) = pmCode(1)
        dBuff(2) = pmCode(2)
        dBuff(3) = pmCode(3)
        pCode(0) = BitConverter.ToInt32(dBuff, Nothing)
        dBuff(0) = pmCode(4)
        dBuff(1) = pmCode(5)
        dBuff(2) = pmCode(6)
        dBuff(3) = pmCode(7)
        pCode(1) = BitConverter.ToInt32(dBuff, Nothing)
        dBuff(0) = pmCode(8)
        dBuff(1) = pmCode(9)
        dBuff(2) = pmCode(10)
        dBuff(3) = pmCode(11)
        pCode(2) = BitConverter.ToInt32(dBuff, Nothing)
        dBuff(0) = pmCode(12)
        dBuff(1) = pmCode(13)
        dBuff(2) = pmCode(14)
        dBuff(3) = pmCode(15)
        pCode(3) = BitConverter.ToInt32(dBuff, Nothing)
        If HexWORD(pCode(0)) = HexWORD(SegmentValue(pSeg(Segments.iProdCode))) _
        AndAlso HexWORD(pCode(1)) = HexWORD(SegmentValue(pSeg(Segments.iProdCode2))) _
        AndAlso HexWORD(pCode(2)) = HexWORD(SegmentValue(pSeg(Segments.iProdCode3))) _
        AndAlso HexWORD(pCode(3)) = HexWORD(SegmentValue(pSeg(Segments.iProdCode4))) Then

            Do While chkInputCrc < 1000
                chkInputCrc = pKey(0, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(chkInputCrc, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(chkInputCrc, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(chkInputCrc, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(chkInputCrc, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(chkInputCrc, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(chkInputCrc, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(chkInputCrc, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(chkInputCrc, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(chkInputCrc, 100000)
            Loop
            chkInputCrc = pKey(0, chkInputCrc)

            If SegmentValue(pSeg(Segments.iCRC2)) = CRC2 Then
                CRC2 = CRC(Encoding.Unicode.GetBytes(UCase(Licensee)))
            End If

            chkInputCrc = pKey(0, chkInputCrc)
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(0, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(0, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(0, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(0, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(0, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(0, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(0, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(0, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(0, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(0, 100000)
            Loop
            chkInputCrc = pKey(0, chkInputCrc)
        End If

        ' Checksum of the key contents
        prodCrc = CRC(Encoding.Unicode.GetBytes(UCase(pSeg(Segments.iProdCode) & pSeg(Segments.iProdCode2) & pSeg(Segments.iProdCode3) & pSeg(Segments.iProdCode4))), CRC2)

        chkInputCrc = pKey(0, chkInputCrc)
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        chkInputCrc = pKey(0, chkInputCrc)

        dataCrc = CRC(Encoding.Unicode.GetBytes(UCase(pSeg(Segments.iExpire))), prodCrc)

        chkInputCrc = pKey(0, chkInputCrc)
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        chkInputCrc = pKey(0, chkInputCrc)

        dataCrc = CRC(Encoding.Unicode.GetBytes(UCase(pSeg(Segments.iUserData))), dataCrc)

        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        chkInputCrc = pKey(0, chkInputCrc)

        keyCrc = CRC(Encoding.Unicode.GetBytes(UCase(PrivateKey)), dataCrc)

        chkInputCrc = pKey(0, chkInputCrc)
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        chkInputCrc = pKey(0, chkInputCrc)

        If keyCrc = SegmentValue(pSeg(Segments.iCRC)) Then

            chkInputCrc = pKey(0, chkInputCrc)
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(0, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(0, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(0, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(0, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(0, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(0, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(0, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(0, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(0, 100000)
            Loop
            If chkInputCrc = 0 Then chkInputCrc = Now.Second
            Do While chkInputCrc < 1000
                chkInputCrc = pKey(0, 100000)
            Loop
            chkInputCrc = pKey(0, chkInputCrc)

            If Not clsPrimes.IsPrime(chkInputCrc) Then
                chkInputCrc = -1
            End If
            ' Return the expire date and user data
            ' stored in the key
            If Not SegmentValue(pSeg(Segments.iExpire)) = -1 Then
                ExpireDate = #1/1/2000#.AddDays(SegmentValue(pSeg(Segments.iExpire)))
            Else
                ExpireDate = Date.MaxValue
            End If
            UserData = SegmentValue(pSeg(Segments.iUserData))
            Return True

        End If

        ' Didn't pass one of the tests, so 
        ' it's an invalid key.
        chkInputCrc = pKey(0, chkInputCrc)
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        If chkInputCrc = 0 Then chkInputCrc = Now.Second
        Do While chkInputCrc < 1000
            chkInputCrc = pKey(0, 100000)
        Loop
        chkInputCrc = pKey(0, chkInputCrc)
        Return False
    End Function

    Private Function pKey(ByVal min As Integer, ByVal max As Integer) As Integer
        If max < 4 Then
            max = 5
        End If

        Dim pool(max) As Byte

        ' Seed a new random number generator
        Dim seedAry(3) As Byte
        Dim myRandom As Random

        ' Get the random numbers and convert to int
        Dim gen As New RNGCryptoServiceProvider()
        gen.GetNonZeroBytes(pool)
        If min > max - 4 Then
            min = max - 4
        End If
        ' Seed the random object
        seedAry(0) = pool(min)
        seedAry(1) = pool(min + 1)
        seedAry(2) = pool(min + 2)
        seedAry(3) = pool(min + 3)
        myRandom = New Random(BitConverter.ToInt32(seedAry, Nothing))


        Return myRandom.Next(min, max)
    End Function

    ' Public (read-only) method to extract
    ' expiration date from license key
    ' Returns Date.MinValue if the key was invalid
    ' and Date.MaxValue (meaning "never expires")
    ' if the key didn't contain a date
    Public Function GetExpire(ByVal Serial As String, ByVal Licensee As String) As Date
        Dim pCode() As String = {}

        ' Shortcut bogus keys
        If TestKey(Serial, Licensee) = False Then Return Nothing
        ' Validate original key string, checking for 
        ' appropriate format and length
        If SplitKey(Serial, pCode) = False Then Return Nothing
        Dim i As Integer
        ' Swap the requested segment bits
        For i = 0 To m_nSwaps - 1
            SwapBit(m_Bits(i), pCode)
        Next i

        ' Extract date and return
        If Not SegmentValue(pCode(Segments.iExpire)) = -1 Then
            Return #1/1/2000#.AddDays(SegmentValue(pCode(Segments.iExpire)))
        Else
            Return Date.MaxValue
        End If

    End Function


    ' Public method to add swap bits
    ' to the bit list
    Friend Sub AddSwapBits(ByVal Word1 As Byte, ByVal Bit1 As Byte, ByVal Word2 As Byte, ByVal Bit2 As Byte)

        ' Declare swap bit list if it
        ' isn't pre-sized
        If m_nSwaps = 0 Then
            ReDim m_Bits(m_nSwaps)
        Else
            ReDim Preserve m_Bits(m_nSwaps)
        End If

        ' Validate the incoming data and bug out if it's bogus
        If (Word1 < 0 Or Word1 > 6 Or Word2 < 0 Or Word2 > 6) Then
            Throw New ArgumentException("Word specification is not within 0-5.")
        End If
        If (Bit1 < 0 Or Bit1 > 31 Or Bit2 < 0 Or Bit2 > 31) Then
            Throw New ArgumentException("Bit specification is not within 0-31.")
        End If

        ' Else store the swap bit info
        ' and bump the swap count
        m_nSwaps = m_nSwaps + 1
        With m_Bits(m_nSwaps - 1)
            .iWord1 = Word1
            .iBit1 = Bit1
            .iWord2 = Word2
            .iBit2 = Bit2
        End With


    End Sub

    ' Private method which both checks a
    ' license key for the correct format,
    ' returning False if it's incorrect
    ' and also split out the key's component
    ' segments.  Note that we also swap ALL
    ' occurrences of the letter O
    ' with a digit 0
    Private Function SplitKey(ByRef LicenseKey As String, ByRef KeySegs() As String) As Boolean

        Dim m_HexSegs As String

        ' If it's an empty string, return False
        If LicenseKey = "" Then Return False

        ' If its format is incorrect
        ' (e.g. if it's not broken up 
        ' into segments by dashes) then return
        ' False
        If LicenseKey.IndexOf("-"c) = -1 Then Return False

        ' If it contains a letter O
        ' just set it equal to the digit 0
        LicenseKey = Replace(LicenseKey, "o", "0", , , CompareMethod.Text)
        m_HexSegs = LicenseKey

        ' Break apart the key
        KeySegs = Split(UCase(m_HexSegs), "-", 8, CompareMethod.Binary)

        ' Check to see that the number of segments == 8
        If UBound(KeySegs) <> 7 Then Return False
        Return True

    End Function

    ' Private method to convert the given
    ' hex number to an Integer
    Private Function SegmentValue(ByVal HexString As String) As Integer
        Dim b As Integer
        Dim pad(3) As Byte
        Dim padcount As Integer

        ' Make sure the first parameter is a valid hex number, and
        ' it's not longer than 8 characters
        If ((Len(HexString) Mod 2) = 0) Then
            If (Len(HexString) <= 8) Then
                ' Convert each pair of hex digits into a byte,
                ' starting with the lowest order byte
                For b = Len(HexString) To 1 Step -2
                    pad(padcount) = "&H" & Mid(HexString, b - 1, 2)
                    padcount = padcount + 1
                Next b
                Return BitConverter.ToInt32(pad, Nothing)
            End If
        End If

    End Function

    ' Private method to compute the CRC checksum 
    ' value of a byte array
    ' Parameters:  A byte array, and an optional
    ' CRC value to continue from.  The default value is 0
    ' Returns: An Integer (signed 4-byte) which 
    ' represents the CRC
    Private Function CRC(ByRef Buffer() As Byte, Optional ByRef InputCrc As Integer = 0) As Integer


        ' Calculates Cyclic Redundancy Check value (CRC) on a buffer.
        ' If InputCrc is omitted, then the default value 0 is used.  
        '
        ' Parameters: Buffer() = All byte values to be included
        '                        in the CRC calculation.
        '             InputCrc = Initializing values for the CRC,
        '                        default value is &H0  (OPTIONAL)
        '
        ' This algorithm assumes an invariant CRC polynomial of:
        '
        '    1 0001 0000 0010 0001
        '    X   X        X     X
        '
        '    Y = X^16 + X^12 + X^5 + 1

        Dim bitIndex As Integer '                                        (LOCAL)
        Dim ByteIndex As Integer '                                       (LOCAL)
        Dim NewBit As Integer '                                          (LOCAL)
        Dim CRC1 As Integer '                                            (LOCAL)

        Try
            CRC1 = InputCrc

            ' Iterate over each byte in the array,
            ' then iterate over each bit in each byte
            ' in turn.
            For ByteIndex = LBound(Buffer) To UBound(Buffer)
                For bitIndex = 0 To 7

                    ' A bit's value may be either True or False after a 
                    ' logical comparison
                    NewBit = ((CRC1 And &H8000) = &H8000) Xor ((Buffer(ByteIndex) And CByte(2 ^ bitIndex)) = 2 ^ bitIndex)
                    CRC1 = (CRC1 And &H7FFF%) * 2
                    If NewBit Then
                        CRC1 = CRC1 Xor &H1021
                    End If
                Next bitIndex
            Next ByteIndex
        Catch ex As Exception
            ' Pass the error on to the caller
            Throw ex
        End Try

        Return CRC1
    End Function

    ' Private function to generate an 8-character hex string
    ' from a given WORD.  Sample usage is as follows:  Suppose
    ' you want to convert the WORD value &HBCAE to the string
    ' "0000BCAE".  The following usage will do the trick:
    ' sHex = HexWORD(&HBCAE)
    Private Function HexWORD(ByVal WORD As Integer, Optional ByVal Prefix As String = "") As String
        Dim lp As Integer '                 (local)
        Dim BitPart() As Byte '             (local)

        ' Break the number into parts
        ReDim BitPart(3)
        BitPart = BitConverter.GetBytes(WORD)
        Dim sb As New System.Text.StringBuilder

        ' Prepend the required prefix
        ' If you want a prefix add the value
        sb.Append(Prefix)

        ' Reassemble the 8-character hex string
        For lp = UBound(BitPart) To LBound(BitPart) Step -1
            If Len(Hex(BitPart(lp))) = 1 Then
                sb.Append("0" & UCase(Hex(BitPart(lp))))
            Else
                sb.Append(UCase(Hex(BitPart(lp))))
            End If
        Next lp
        Return sb.ToString

    End Function

    ' Private method to swap bits in the key
    ' based on the information in the BitList
    ' structure input parameter
    Private Sub SwapBit(ByRef BitList As TBits, ByRef KeySegs() As String)

        Dim ValStr As Integer
        Dim Val1 As Integer
        Dim Val2 As Integer

        ' This function flips bit iBit2 of
        ' word iWord1 and bit iBit1 of word
        ' iWord2, and then exchanges the two
        ' words inside the key.
        ValStr = SegmentValue(KeySegs(BitList.iWord1))
        Val1 = SegmentValue(KeySegs(BitList.iWord2))

        ' Flip the requested bits
        Val2 = (ValStr Xor CInt(2 ^ BitList.iBit2))
        ValStr = Val1 Xor CInt(2 ^ BitList.iBit1)

        ' Convert the value back into a hex string
        KeySegs(BitList.iWord1) = HexWORD(Val2)
        KeySegs(BitList.iWord2) = HexWORD(ValStr)


    End Sub

End Class
