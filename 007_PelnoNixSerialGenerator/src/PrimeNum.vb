''' <summary>
''' Requires three Subs taking Long values; TestNum takes a limit before the number.
''' </summary>
Public Interface PrimeNum
    Sub PrimeNumber(ByVal num As Long)
    Sub CurrentNum(ByVal num As Long)
    Sub TestNum(ByVal TestLimit As Long, ByVal TNum As Long)
End Interface
