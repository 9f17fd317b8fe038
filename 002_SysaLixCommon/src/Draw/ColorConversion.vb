' Converts colours between byte components, "#RRGGBB" or "#AARRGGBB" hex strings and
' System.Drawing.Color values. The methods are independent static helpers with no shared state.
' RgbToHex and ARgbToHex build hex text, and HexToRGB parses it back. ColorStringToColor reads the
' text of a Color's ToString. Failures are rethrown with the input values and
' Logger.FixIt.ErrorDetails appended, except in ARgbToHex, which returns an empty string.
Imports System
Imports System.Drawing
Namespace Draw
''' <summary>
''' Класс цветов
''' </summary>
''' <remarks></remarks>
Public Class ColorConversion

    ''' <summary>
    ''' Hex gives uppercase digits without padding, so values below 16 get a leading "0" to keep two
    ''' digits per channel; for example r=10, g=255, b=0 gives "#0AFF00".
    ''' </summary>
    Public Shared Function RgbToHex(ByVal r As Byte, ByVal g As Byte, ByVal b As Byte) As String
        Try
            Dim resultR As String
            If (r < 16) Then resultR = 0 & Hex(r) Else resultR = Hex(r)
            Dim resultG As String
            If (g < 16) Then resultG = 0 & Hex(g) Else resultG = Hex(g)
            Dim resultB As String
            If (b < 16) Then resultB = 0 & Hex(b) Else resultB = Hex(b)
            RgbToHex = "#" & resultR & resultG & resultB
        Catch ex As Exception
            Throw New Exception("Ошибка в ColorConversion.RgbToHex (RGB в HTML цвет.)" & vbNewLine & _
                                "данные в момент ошибки" & vbNewLine & _
                                "r(значение красного цвета) = " & r.ToString & vbNewLine & _
                                "g(значение зеленого цвета) = " & g.ToString & vbNewLine & _
                                "b(значение голубого цвета) = " & b.ToString & vbNewLine & vbNewLine & vbNewLine & _
                                Logger.FixIt.ErrorDetails(ex))
        End Try
    End Function

    ''' <summary>
    ''' Получение hex строки из Color объекта (В отличие от RgbToHex включает значение Alpha)
    ''' </summary>
    ''' <param name="a">Цвет прозрачности</param>
    ''' <param name="r">Цвет красный</param>
    ''' <param name="g">Цвет зеленый</param>
    ''' <param name="b">Цвет голубой</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ARgbToHex(ByVal a As Byte, ByVal r As Byte, ByVal g As Byte, ByVal b As Byte) As String
        ' Pads like RgbToHex but puts alpha first, so a=128, r=255, g=0, b=0 gives "#80FF0000";
        ' any exception yields "" instead of being rethrown.
        Try
            Dim resultA As String
            If (a < 16) Then resultA = 0 & Hex(a) Else resultA = Hex(a)
            Dim resultR As String
            If (r < 16) Then resultR = 0 & Hex(r) Else resultR = Hex(r)
            Dim resultG As String
            If (g < 16) Then resultG = 0 & Hex(g) Else resultG = Hex(g)
            Dim resultB As String
            If (b < 16) Then resultB = 0 & Hex(b) Else resultB = Hex(b)
            ARgbToHex = "#" & resultA & resultR & resultG & resultB
        Catch ex As Exception
            ARgbToHex = ""
        End Try
    End Function

    ''' <summary>
    ''' Strips the "Color [", bracket and "A=", "R=", "G=", "B=" markers, then picks a Color
    ''' overload by the number of comma parts. "Color [Red]" becomes "Red" and is passed to
    ''' FromName. "Color [A=255, R=128, G=0, B=0]" becomes four parts and is passed to FromArgb.
    ''' Text shorter than 3 characters after stripping returns an empty Color. Two parts, or five or
    ''' more, match no case and return the default Color. A component above 255 fails in CByte and
    ''' is rethrown.
    ''' </summary>
    Public Shared Function ColorStringToColor(ByVal colorString As String) As Drawing.Color
        Try
            colorString = colorString.Replace("Color [", "")
            colorString = colorString.Replace("]", "").Replace("[", "").Replace("A=", "").Replace("R=", "").Replace("G=", "").Replace("B=", "")
            If colorString.Length < 3 Then Return New Drawing.Color()
            'Get all the components
            Dim oArray() As String = colorString.Split(",")
            'Now determine which overload to use
            Select Case oArray.GetUpperBound(0)
                Case 0
                    Return Drawing.Color.FromName(oArray(0).Trim())
                Case 2
                    Return Drawing.Color.FromArgb(CByte(oArray(0).Trim()), CByte(oArray(1).Trim()), CByte(oArray(2).Trim()))
                Case 3
                    Return Drawing.Color.FromArgb(CByte(oArray(0).Trim()), CByte(oArray(1).Trim()), CByte(oArray(2).Trim()), CByte(oArray(3).Trim()))
            End Select
        Catch ex As Exception
            Throw New Exception("Ошибка в ColorConversion.ColorStringToColor (Color объект - из RGB строки создаю объект Color.)" & vbNewLine & _
                                "данные в момент ошибки" & vbNewLine & _
                                "colorString(Строковое представление RGB, прим. 128,0,0) = " & colorString.ToString & vbNewLine & vbNewLine & vbNewLine & _
                                Logger.FixIt.ErrorDetails(ex))
        End Try
    End Function

    'Mirrors FromArgb( Int32 ) function in System.Drawing.Color
    Public Shared Function HexToRGB(ByVal hexcolor As String) As Drawing.Color
        ' Mid is 1-based, so position 1, normally "#", is skipped unchecked. Nine characters read
        ' alpha, red, green and blue pairs, so "#80FF0000" gives A=128, R=255. Seven characters
        ' give alpha 255. Any other length returns Black, and a non-hex pair throws in the "&H"
        ' conversion.
        Try
            If hexcolor.Length <> 9 OrElse hexcolor.Length <> 7 Then
                If hexcolor.Length = 9 Then
                    Dim ac As Byte = CType("&H" & Mid(hexcolor, 2, 2), Byte)
                    Dim rc As Byte = CType("&H" & Mid(hexcolor, 4, 2), Byte)
                    Dim gc As Byte = CType("&H" & Mid(hexcolor, 6, 2), Byte)
                    Dim bc As Byte = CType("&H" & Mid(hexcolor, 8, 2), Byte)
                    Return System.Drawing.Color.FromArgb(ac, rc, gc, bc)
                ElseIf hexcolor.Length = 7 Then
                    Dim ac As Integer = 255
                    Dim rc As Byte = CType("&H" & Mid(hexcolor, 2, 2), Byte)
                    Dim gc As Byte = CType("&H" & Mid(hexcolor, 4, 2), Byte)
                    Dim bc As Byte = CType("&H" & Mid(hexcolor, 6, 2), Byte)
                    Return System.Drawing.Color.FromArgb(ac, rc, gc, bc)
                Else
                    Return System.Drawing.Color.Black
                End If
            End If
        Catch ex As Exception
            Throw New Exception("Ошибка в ColorConversion.HexToRGB)" & vbNewLine & _
                                "данные в момент ошибки" & vbNewLine & _
                                ex.ToString)
        End Try
    End Function

End Class
End Namespace
