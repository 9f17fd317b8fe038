Imports System.Threading
Imports PelnoNix.SerialGenerator
Imports Xunit

Public Class SerialGeneratorTests
    Private Const PrivateKey As String = "test-private-key"
    Private Shared ReadOnly Product As New Guid("0F1E2D3C-4B5A-6978-8796-A5B4C3D2E1F0")
    Private Shared ReadOnly Expire As New Date(2031, 5, 17)

    <Fact>
    Public Sub SerialIsCreatedAndValidatedBackWithItsExpiryAndUserData()
        Dim generator As New SerialNumberGenerator
        ' Arguments are the key, the licensee name, the product GUID, the expiry date and an
        ' integer of user data carried in the serial.
        Dim serial As String = generator.CreateSerial(PrivateKey, "John Smith", Product, Expire, 42)

        Dim expireRead As Date
        Dim userData As Integer
        ' The ByRef outputs give back the expiry date and user data stored in the serial.
        Assert.True(generator.ValidateSerial(serial, PrivateKey, "John Smith", Product, expireRead, userData))
        Assert.Equal(Expire, expireRead)
        Assert.Equal(42, userData)
        ' A second generator registers the same swap list, as a validating program would.
        Assert.True(New SerialNumberGenerator().ValidateSerial(serial, PrivateKey, "John Smith", Product))
    End Sub

    <Fact>
    Public Sub SerialIsRefusedForAnotherLicenseeProductOrKey()
        Dim generator As New SerialNumberGenerator
        Dim serial As String = generator.CreateSerial(PrivateKey, "John Smith", Product, Expire, 1)

        ' Licensee, product and key are each checked, so changing any one of them fails
        ' validation.
        Assert.False(generator.ValidateSerial(serial, PrivateKey, "Jane Smith", Product))
        Assert.False(generator.ValidateSerial(serial, PrivateKey, "John Smith", Guid.NewGuid()))
        Assert.False(generator.ValidateSerial(serial, "another-key", "John Smith", Product))
    End Sub

    <Fact>
    Public Sub ExpiryAndSerialDataAreReadWithTheLicenseeOnly()
        Dim generator As New SerialNumberGenerator
        Dim serial As String = generator.CreateSerial(PrivateKey, "John Smith", Product, Expire, 7)

        ' GetExpire and SerialDataIsValid need only the serial and the licensee, not the key or
        ' product.
        Assert.Equal(Expire, generator.GetExpire(serial, "John Smith"))
        Assert.True(generator.SerialDataIsValid(serial, "John Smith"))
        Assert.False(generator.SerialDataIsValid(serial, "Jane Smith"))
        ' For the wrong licensee GetExpire returns Date.MinValue rather than throwing.
        Assert.Equal(Date.MinValue, generator.GetExpire(serial, "Jane Smith"))
        ' Date.MaxValue survives the round trip unchanged.
        Assert.Equal(Date.MaxValue, generator.GetExpire(generator.CreateSerial(PrivateKey, "John Smith", Product, Date.MaxValue, 0), "John Smith"))
    End Sub

    <Fact>
    Public Sub IsPrimeTellsPrimes()
        Assert.True(clsPrimes.IsPrime(2))
        Assert.True(clsPrimes.IsPrime(97))
        Assert.False(clsPrimes.IsPrime(1))
        ' 91 is 7 times 13.
        Assert.False(clsPrimes.IsPrime(91))
        Assert.False(clsPrimes.IsPrime(9))
    End Sub

    ''' <summary>
    ''' Records the number passed to PrimeNumber and signals Done; the other two callbacks do
    ''' nothing.
    ''' </summary>
    Private Class PrimeListener
        Implements PrimeNum
        ''' <summary>
        ''' -1 means no prime has been reported yet.
        ''' </summary>
        Public Found As Long = -1
        Public ReadOnly Done As New ManualResetEvent(False)

        Public Sub PrimeNumber(num As Long) Implements PrimeNum.PrimeNumber
            Found = num
            Done.Set()
        End Sub
        Public Sub CurrentNum(num As Long) Implements PrimeNum.CurrentNum
        End Sub
        Public Sub TestNum(TestLimit As Long, TNum As Long) Implements PrimeNum.TestNum
        End Sub
    End Class

    <Fact>
    Public Sub GetLastPrimeReportsTheLargestPrimeOnABackgroundThread()
        Dim listener As New PrimeListener
        ' GetLastPrime returns before the answer is known; the result comes through the listener
        ' on another thread.
        clsPrimes.GetLastPrime(listener, 100)
        Assert.True(listener.Done.WaitOne(10000))
        ' 97 is the largest prime below 100.
        Assert.Equal(97L, listener.Found)
    End Sub
End Class
