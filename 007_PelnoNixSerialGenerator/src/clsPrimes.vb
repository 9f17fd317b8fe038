Public Class clsPrimes
    Private Shared cb As PrimeNum
    Private Shared maxnum As Long
    Public Shared Function IsPrime(ByVal TestPrime As Long) As Boolean
        Dim z As Long
        Dim a As Long
        If TestPrime < 2 Then Return False
        If TestPrime = 2 Then Return True
        If TestPrime Mod 2 = 0 Then
            Return False
        End If
        If cb IsNot Nothing Then cb.CurrentNum(TestPrime)
        z = 3
        a = TestPrime
        ' Odd divisors only; a becomes TestPrime \ z, stopping near the square root. For 7: 3
        ' fails, a=2, so True.
        Do While z < a
            If cb IsNot Nothing Then cb.TestNum(a, z)
            If TestPrime Mod z = 0 Then Return False
            a = TestPrime \ z
            z += 2
        Loop
        Return True
    End Function

    Public Shared Sub GetLastPrime(ByVal Callback As PrimeNum, ByVal num As Long)
        cb = Callback
        Dim Starter As System.Threading.ThreadStart = AddressOf Start
        Dim t As System.Threading.Thread = New System.Threading.Thread(Starter)
        t.IsBackground = True
        ' Set before Start so the new thread reads it.
        maxnum = num
        t.Start()
    End Sub
    Private Shared Sub Start()
        cb.PrimeNumber(GetLongPrime())
        ' Later IsPrime calls then stop reporting.
        cb = Nothing
    End Sub
    Private Shared Function GetLongPrime() As Long
        ' Gives 0 when num is below 2.
        For x As Long = maxnum To 1 Step -1
            If IsPrime(x) Then Return x
        Next
    End Function
End Class
