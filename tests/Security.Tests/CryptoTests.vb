Imports SysaLix.Common.Encryption
Imports SysaLix.Common.Security
Imports Xunit

Public Class CryptoTests

    <Fact>
    Public Sub DigestsOfTheUtf16TextAreTheKnownOnes()
        Dim hasher As New Crypto
        ' MD5 gives lowercase hex, CreateHash 28 Base64 characters (20 bytes), and GetHashSha512
        ' 88 Base64 characters (64 bytes).
        Assert.Equal("ce1473cf80c6b3fda8e3dfc006adc315", Crypto.MD5("abc"))
        Assert.Equal("nwT0GoSFFBYgUOPWjBp6u0QdwrU=", hasher.CreateHash("abc"))
        Assert.Equal("rdi4FU33pzTSlHqYH05hxTZnENYQBA5bVIlNEAbokoPLoIIoftXdTCXNqlr1bSSrn77cVolxMLC18+UMf57m3w==", hasher.GetHashSha512("abc"))
        ' Nothing and the empty string both give an empty string from every hash.
        Assert.Equal({"", "", ""}, {Crypto.MD5(Nothing), hasher.CreateHash(""), hasher.GetHashSha512(Nothing)})
    End Sub

    <Fact>
    Public Sub OneWayHashMatchesItsOwnTextOnly()
        Dim hashed As String = Crypto.HashOneWay("пароль")
        ' Two hashes of the same text differ, yet each one still matches its text in CompareHash.
        Assert.NotEqual(hashed, Crypto.HashOneWay("пароль"))
        Assert.True(Crypto.CompareHash("пароль", hashed))
        Assert.False(Crypto.CompareHash("пароли", hashed))
        ' A stored value of another length never matches.
        Assert.False(Crypto.CompareHash("пароль", Convert.ToBase64String(New Byte(39) {})))
        ' A stored value that is not Base64 throws rather than giving False.
        Assert.Throws(Of FormatException)(Function() Crypto.CompareHash("пароль", "not base64!"))
    End Sub

    <Fact>
    Public Sub RsaEncryptsWithThePublicKeyAndDecryptsWithThePair()
        Dim rsa As New RSA
        ' Encrypt64 and Decrypt64 take no key argument; they work with the keyPair field set here.
        rsa.keyPair = rsa.CreateKeyPair()
        Dim publicKey As String = rsa.GetPublicKey(rsa.keyPair)
        ' The public key leaves out the private exponent D.
        Assert.DoesNotContain("<D>", publicKey)
        Assert.Equal("", rsa.Encrypt("", publicKey))
        Assert.Equal("short text", rsa.Decrypt(rsa.Encrypt("short text", publicKey), rsa.keyPair))

        ' 203 UTF-16 characters are 406 bytes: four blocks of at most 117 bytes, one 128-byte cipher each.
        Dim text As String = New String("ж"c, 200) & "end"
        Dim cipher As String = rsa.Encrypt64(text)
        Assert.Equal(512, Convert.FromBase64String(cipher).Length)
        Assert.Equal(text, rsa.Decrypt64(cipher))
        ' An empty cipher decrypts to an empty string.
        Assert.Equal("", rsa.Decrypt64(""))
    End Sub

End Class
