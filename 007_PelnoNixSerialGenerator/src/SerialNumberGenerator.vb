''' <summary>
''' Wraps one LicenseKey so an application can create, read and check license serials through a
''' component it can place on a designer surface. The constructor registers a long fixed sequence of
''' bit-swap pairs on that LicenseKey. All four public methods then pass their arguments straight to
''' it, so every result comes from that configured object. Each instance builds and configures its
''' own LicenseKey, and no state is shared between instances. No public method can run before the
''' constructor finishes, so the pairs are always registered before any key work. The attribute
''' gives the designer toolbox an icon taken from the embedded Serial.bmp resource.
''' </summary>
<System.Drawing.ToolboxBitmap(GetType(PelnoNix.SerialGenerator.SerialNumberGenerator), "Serial.bmp")> Public Class SerialNumberGenerator
    Inherits System.ComponentModel.Component

    ''' <summary>
    ''' The field initializer runs before the constructor body, so the AddSwapBits calls always find
    ''' an existing object. The field is private, and only the constructor adds pairs to it.
    ''' </summary>
    Private lKey As New LicenseKey

    ''' <summary>
    ''' Takes no parameters, which lets a designer create the component. The whole swap list is
    ''' registered again for every new instance, so construction cost grows with the length of the
    ''' list.
    ''' </summary>
    Public Sub New()

        Dim res As String
        For Each res In Me.GetType.Assembly.GetManifestResourceNames()
        Next

        'Add the bits to be swapped and the bit positions in the same order as they have been used at the licensekey generator

        lKey.AddSwapBits(0, 12, 2, 25)
        ' Each call below is one entry, and the calls run strictly in the order written. An
        ' entry's position in the list therefore matters as much as its four values.
        lKey.AddSwapBits(4, 16, 1, 28)
        lKey.AddSwapBits(2, 2, 4, 10)
        lKey.AddSwapBits(3, 23, 1, 0)
        lKey.AddSwapBits(0, 23, 5, 13)
        lKey.AddSwapBits(3, 9, 5, 24)
        ' This entry and the next share the pair 3,11, so if entries act as swaps their order
        ' cannot change. Take X=4,25, Y=3,11 and Z=3,26 holding 1, 0 and 0. Swapping X,Y and then
        ' Z,Y gives X=0, Y=0, Z=1. The reverse order gives X=0, Y=1, Z=0.
        lKey.AddSwapBits(4, 25, 3, 11)
        lKey.AddSwapBits(3, 26, 3, 11)
        lKey.AddSwapBits(5, 8, 5, 6)
        ' Both ends name the same position. If applied as a swap, this entry leaves the bit as it
        ' is, but it still holds its place in the sequence that must match the generator.
        lKey.AddSwapBits(5, 9, 5, 9)

        lKey.AddSwapBits(1, 28, 3, 0)
        lKey.AddSwapBits(3, 1, 3, 22)
        lKey.AddSwapBits(0, 19, 3, 11)
        lKey.AddSwapBits(3, 18, 0, 11)
        lKey.AddSwapBits(5, 2, 0, 22)
        lKey.AddSwapBits(0, 28, 1, 19)
        ' Reuses position 0,28 from the entry above. Positions recur throughout the list, so
        ' dropping or merging any entry changes the combined result of the entries around it.
        lKey.AddSwapBits(0, 28, 5, 12)
        lKey.AddSwapBits(2, 3, 1, 28)
        lKey.AddSwapBits(3, 10, 3, 20)
        lKey.AddSwapBits(3, 4, 5, 0)
        lKey.AddSwapBits(4, 8, 4, 27)
        lKey.AddSwapBits(4, 10, 4, 24)
        lKey.AddSwapBits(3, 17, 5, 26)
        lKey.AddSwapBits(3, 5, 0, 16)
        lKey.AddSwapBits(0, 29, 4, 15)
        lKey.AddSwapBits(0, 3, 4, 9)
        lKey.AddSwapBits(2, 13, 4, 27)
        lKey.AddSwapBits(0, 20, 3, 14)
        lKey.AddSwapBits(3, 7, 3, 1)
        lKey.AddSwapBits(5, 0, 1, 0)


        ' The blank lines only separate the statements visually, and the calls form one continuous
        ' sequence. Moving a call across a gap still changes its place in the order.
        lKey.AddSwapBits(1, 18, 0, 20)
        lKey.AddSwapBits(5, 11, 1, 24)
        lKey.AddSwapBits(1, 5, 0, 1)
        lKey.AddSwapBits(0, 1, 5, 11)
        lKey.AddSwapBits(0, 6, 3, 23)
        lKey.AddSwapBits(5, 7, 3, 30)
        lKey.AddSwapBits(5, 7, 2, 11)
        lKey.AddSwapBits(4, 4, 4, 18)
        lKey.AddSwapBits(1, 28, 1, 10)
        lKey.AddSwapBits(3, 11, 4, 22)
        lKey.AddSwapBits(4, 21, 3, 30)
        lKey.AddSwapBits(4, 19, 4, 9)
        lKey.AddSwapBits(1, 17, 1, 24)
        lKey.AddSwapBits(5, 27, 4, 11)
        lKey.AddSwapBits(3, 27, 2, 0)
        lKey.AddSwapBits(0, 7, 3, 10)
        lKey.AddSwapBits(5, 10, 0, 24)
        lKey.AddSwapBits(0, 14, 4, 2)
        lKey.AddSwapBits(5, 8, 1, 8)
        lKey.AddSwapBits(2, 30, 4, 17)
        lKey.AddSwapBits(1, 29, 2, 16)

        lKey.AddSwapBits(2, 4, 0, 14)
        lKey.AddSwapBits(5, 17, 5, 13)
        lKey.AddSwapBits(4, 6, 5, 23)
        lKey.AddSwapBits(5, 28, 1, 11)
        lKey.AddSwapBits(5, 15, 4, 28)
        lKey.AddSwapBits(5, 16, 3, 18)
        lKey.AddSwapBits(1, 30, 1, 27)
        lKey.AddSwapBits(1, 8, 5, 19)
        lKey.AddSwapBits(5, 7, 5, 28)
        lKey.AddSwapBits(3, 5, 5, 27)
        lKey.AddSwapBits(4, 28, 0, 20)
        lKey.AddSwapBits(4, 17, 0, 15)
        lKey.AddSwapBits(0, 15, 4, 26)
        lKey.AddSwapBits(4, 1, 5, 22)
        lKey.AddSwapBits(2, 21, 0, 4)
        lKey.AddSwapBits(2, 9, 2, 13)

        lKey.AddSwapBits(2, 3, 2, 6)
        lKey.AddSwapBits(4, 11, 2, 12)
        lKey.AddSwapBits(0, 0, 5, 6)
        lKey.AddSwapBits(4, 12, 2, 0)
        lKey.AddSwapBits(0, 17, 5, 14)
        lKey.AddSwapBits(5, 19, 4, 5)
        lKey.AddSwapBits(1, 0, 1, 28)
        lKey.AddSwapBits(3, 26, 4, 17)
        lKey.AddSwapBits(4, 25, 0, 28)
        lKey.AddSwapBits(1, 21, 3, 7)
        lKey.AddSwapBits(5, 30, 5, 23)
        lKey.AddSwapBits(3, 14, 1, 7)
        lKey.AddSwapBits(1, 0, 3, 14)
        lKey.AddSwapBits(4, 23, 0, 29)
        lKey.AddSwapBits(4, 29, 5, 22)
        lKey.AddSwapBits(4, 15, 1, 25)
        lKey.AddSwapBits(3, 4, 1, 19)
        lKey.AddSwapBits(1, 9, 1, 10)
        lKey.AddSwapBits(2, 16, 2, 24)



        ' Repeats, value for value, an entry further down (2,14,0,24). Both must stay, because
        ' other entries touch these positions in between and the sequence has to match the
        ' generator's exactly.
        lKey.AddSwapBits(2, 14, 0, 24)
        lKey.AddSwapBits(3, 25, 3, 5)
        lKey.AddSwapBits(3, 27, 5, 29)
        lKey.AddSwapBits(3, 22, 1, 29)
        lKey.AddSwapBits(2, 20, 2, 25)
        lKey.AddSwapBits(5, 21, 1, 27)
        lKey.AddSwapBits(3, 27, 2, 19)
        lKey.AddSwapBits(2, 1, 5, 9)
        lKey.AddSwapBits(0, 19, 3, 20)
        lKey.AddSwapBits(5, 13, 5, 1)
        lKey.AddSwapBits(1, 10, 1, 26)
        lKey.AddSwapBits(5, 25, 3, 19)
        lKey.AddSwapBits(4, 8, 1, 15)
        lKey.AddSwapBits(3, 20, 3, 17)
        lKey.AddSwapBits(3, 27, 0, 27)
        lKey.AddSwapBits(5, 15, 2, 13)
        lKey.AddSwapBits(3, 12, 4, 8)
        lKey.AddSwapBits(2, 21, 3, 23)
        lKey.AddSwapBits(1, 23, 5, 28)
        lKey.AddSwapBits(3, 21, 3, 27)

        lKey.AddSwapBits(1, 14, 1, 27)
        lKey.AddSwapBits(1, 22, 2, 0)
        lKey.AddSwapBits(5, 3, 3, 16)
        lKey.AddSwapBits(3, 14, 2, 30)
        lKey.AddSwapBits(3, 2, 3, 12)
        lKey.AddSwapBits(0, 22, 3, 7)
        lKey.AddSwapBits(1, 7, 2, 25)
        lKey.AddSwapBits(2, 0, 0, 0)
        lKey.AddSwapBits(1, 2, 5, 23)
        lKey.AddSwapBits(3, 19, 0, 19)
        lKey.AddSwapBits(1, 12, 2, 8)
        lKey.AddSwapBits(3, 11, 3, 17)
        lKey.AddSwapBits(5, 29, 0, 26)
        lKey.AddSwapBits(3, 28, 2, 28)
        lKey.AddSwapBits(1, 16, 4, 0)
        lKey.AddSwapBits(2, 24, 0, 30)
        lKey.AddSwapBits(3, 25, 0, 2)
        lKey.AddSwapBits(3, 16, 1, 7)

        lKey.AddSwapBits(3, 9, 5, 19)
        lKey.AddSwapBits(1, 6, 2, 13)
        lKey.AddSwapBits(2, 3, 4, 13)
        lKey.AddSwapBits(1, 3, 0, 4)
        lKey.AddSwapBits(4, 23, 1, 13)
        lKey.AddSwapBits(1, 20, 4, 16)
        lKey.AddSwapBits(4, 11, 5, 23)
        lKey.AddSwapBits(1, 15, 5, 2)
        lKey.AddSwapBits(5, 5, 3, 26)
        lKey.AddSwapBits(0, 24, 4, 29)
        lKey.AddSwapBits(3, 1, 5, 23)
        lKey.AddSwapBits(4, 28, 0, 11)
        lKey.AddSwapBits(1, 8, 5, 27)
        lKey.AddSwapBits(5, 16, 1, 30)
        lKey.AddSwapBits(0, 28, 1, 14)
        lKey.AddSwapBits(0, 4, 0, 1)
        lKey.AddSwapBits(4, 8, 1, 7)
        lKey.AddSwapBits(2, 18, 2, 18)
        lKey.AddSwapBits(5, 1, 5, 18)
        lKey.AddSwapBits(4, 23, 1, 24)
        lKey.AddSwapBits(1, 14, 2, 11)
        lKey.AddSwapBits(4, 0, 4, 3)
        lKey.AddSwapBits(1, 7, 4, 1)
        lKey.AddSwapBits(3, 26, 3, 28)
        lKey.AddSwapBits(2, 0, 4, 27)
        lKey.AddSwapBits(3, 6, 2, 27)
        lKey.AddSwapBits(4, 7, 5, 20)
        lKey.AddSwapBits(2, 20, 0, 9)
        lKey.AddSwapBits(1, 9, 1, 9)
        lKey.AddSwapBits(1, 26, 4, 8)
        lKey.AddSwapBits(4, 0, 2, 27)
        lKey.AddSwapBits(2, 7, 4, 30)
        lKey.AddSwapBits(2, 10, 2, 25)
        lKey.AddSwapBits(2, 15, 1, 21)
        lKey.AddSwapBits(3, 13, 2, 0)
        lKey.AddSwapBits(3, 24, 0, 27)
        lKey.AddSwapBits(0, 26, 4, 24)
        lKey.AddSwapBits(0, 14, 3, 14)
        lKey.AddSwapBits(1, 9, 5, 24)
        lKey.AddSwapBits(4, 2, 1, 5)
        lKey.AddSwapBits(0, 9, 4, 28)

        lKey.AddSwapBits(3, 27, 5, 5)
        lKey.AddSwapBits(0, 15, 4, 15)
        lKey.AddSwapBits(5, 16, 2, 13)
        lKey.AddSwapBits(5, 1, 1, 26)
        lKey.AddSwapBits(0, 5, 3, 22)
        lKey.AddSwapBits(5, 29, 0, 10)
        lKey.AddSwapBits(0, 28, 1, 17)
        lKey.AddSwapBits(2, 13, 2, 27)
        lKey.AddSwapBits(5, 21, 0, 29)
        lKey.AddSwapBits(5, 11, 0, 16)
        lKey.AddSwapBits(0, 4, 3, 19)
        lKey.AddSwapBits(1, 14, 1, 18)
        lKey.AddSwapBits(1, 19, 2, 2)
        lKey.AddSwapBits(4, 26, 1, 14)
        lKey.AddSwapBits(2, 8, 2, 1)
        lKey.AddSwapBits(4, 23, 0, 21)
        lKey.AddSwapBits(5, 15, 2, 16)

        lKey.AddSwapBits(3, 10, 3, 1)
        lKey.AddSwapBits(4, 27, 5, 4)
        lKey.AddSwapBits(4, 6, 0, 8)
        lKey.AddSwapBits(4, 27, 4, 0)
        lKey.AddSwapBits(2, 4, 4, 24)
        lKey.AddSwapBits(4, 24, 1, 3)
        lKey.AddSwapBits(0, 26, 2, 16)
        lKey.AddSwapBits(3, 1, 2, 22)
        lKey.AddSwapBits(5, 12, 2, 1)
        lKey.AddSwapBits(3, 8, 5, 22)
        lKey.AddSwapBits(2, 15, 0, 22)
        lKey.AddSwapBits(2, 13, 1, 14)
        lKey.AddSwapBits(1, 10, 0, 30)
        lKey.AddSwapBits(5, 30, 0, 11)
        lKey.AddSwapBits(0, 21, 4, 30)
        lKey.AddSwapBits(2, 20, 3, 6)
        lKey.AddSwapBits(4, 29, 0, 2)
        lKey.AddSwapBits(0, 30, 4, 10)
        lKey.AddSwapBits(2, 9, 2, 5)

        lKey.AddSwapBits(3, 11, 1, 5)
        lKey.AddSwapBits(3, 24, 3, 21)
        lKey.AddSwapBits(3, 7, 0, 29)
        lKey.AddSwapBits(1, 29, 3, 27)
        lKey.AddSwapBits(1, 12, 1, 6)
        lKey.AddSwapBits(1, 19, 1, 2)
        lKey.AddSwapBits(4, 28, 0, 1)
        lKey.AddSwapBits(3, 27, 0, 26)
        lKey.AddSwapBits(5, 3, 1, 11)
        lKey.AddSwapBits(0, 12, 4, 4)
        lKey.AddSwapBits(4, 5, 2, 8)
        lKey.AddSwapBits(0, 7, 5, 24)
        lKey.AddSwapBits(4, 19, 1, 8)
        lKey.AddSwapBits(5, 29, 3, 17)
        lKey.AddSwapBits(0, 18, 1, 28)
        lKey.AddSwapBits(5, 3, 5, 24)
        lKey.AddSwapBits(0, 11, 3, 2)
        lKey.AddSwapBits(4, 3, 0, 28)
        lKey.AddSwapBits(5, 30, 2, 1)

        lKey.AddSwapBits(3, 14, 2, 17)
        lKey.AddSwapBits(2, 24, 5, 21)
        lKey.AddSwapBits(1, 5, 3, 13)
        lKey.AddSwapBits(5, 12, 0, 16)
        lKey.AddSwapBits(0, 0, 4, 10)
        lKey.AddSwapBits(5, 2, 1, 21)
        lKey.AddSwapBits(3, 7, 1, 9)
        lKey.AddSwapBits(3, 8, 1, 17)
        lKey.AddSwapBits(1, 4, 1, 4)
        lKey.AddSwapBits(4, 28, 0, 30)
        lKey.AddSwapBits(4, 21, 4, 2)
        lKey.AddSwapBits(5, 23, 4, 27)
        lKey.AddSwapBits(2, 14, 5, 10)
        lKey.AddSwapBits(3, 10, 3, 24)
        lKey.AddSwapBits(4, 29, 2, 11)
        lKey.AddSwapBits(4, 4, 1, 2)
        lKey.AddSwapBits(3, 22, 0, 28)
        lKey.AddSwapBits(5, 30, 0, 23)

        lKey.AddSwapBits(5, 25, 5, 29)

        lKey.AddSwapBits(0, 27, 3, 30)
        lKey.AddSwapBits(0, 6, 2, 21)
        lKey.AddSwapBits(1, 30, 1, 20)
        lKey.AddSwapBits(0, 2, 2, 15)
        lKey.AddSwapBits(0, 25, 5, 11)
        lKey.AddSwapBits(5, 21, 5, 19)
        lKey.AddSwapBits(1, 20, 4, 15)
        lKey.AddSwapBits(2, 11, 2, 28)
        lKey.AddSwapBits(3, 13, 0, 0)
        lKey.AddSwapBits(3, 23, 2, 0)
        lKey.AddSwapBits(4, 29, 0, 6)
        lKey.AddSwapBits(3, 13, 3, 28)
        lKey.AddSwapBits(3, 11, 0, 2)
        lKey.AddSwapBits(4, 14, 1, 6)

        lKey.AddSwapBits(2, 30, 4, 9)
        lKey.AddSwapBits(2, 8, 0, 19)
        lKey.AddSwapBits(1, 27, 1, 4)
        lKey.AddSwapBits(5, 6, 0, 13)
        lKey.AddSwapBits(4, 7, 3, 20)
        lKey.AddSwapBits(2, 22, 1, 17)
        lKey.AddSwapBits(1, 5, 1, 17)
        lKey.AddSwapBits(0, 28, 3, 10)
        lKey.AddSwapBits(3, 4, 1, 30)
        lKey.AddSwapBits(2, 2, 5, 6)

        lKey.AddSwapBits(2, 14, 2, 30)
        lKey.AddSwapBits(1, 8, 2, 19)
        lKey.AddSwapBits(0, 19, 5, 9)
        lKey.AddSwapBits(2, 25, 1, 0)
        lKey.AddSwapBits(4, 30, 2, 22)
        lKey.AddSwapBits(1, 15, 4, 9)
        lKey.AddSwapBits(3, 18, 5, 7)
        lKey.AddSwapBits(2, 16, 3, 19)
        lKey.AddSwapBits(0, 2, 5, 5)
        lKey.AddSwapBits(5, 1, 0, 12)


        lKey.AddSwapBits(2, 20, 4, 24)
        lKey.AddSwapBits(4, 9, 3, 12)
        lKey.AddSwapBits(1, 10, 0, 18)
        lKey.AddSwapBits(4, 7, 4, 10)
        lKey.AddSwapBits(1, 30, 1, 10)
        lKey.AddSwapBits(1, 20, 3, 9)
        lKey.AddSwapBits(1, 24, 4, 19)
        lKey.AddSwapBits(4, 3, 3, 1)
        lKey.AddSwapBits(0, 29, 5, 24)
        lKey.AddSwapBits(1, 10, 2, 7)

        ' Same four values as an earlier entry. If entries are swaps, the two do not cancel each
        ' other out, because the entries between them move some of the same positions.
        lKey.AddSwapBits(2, 14, 0, 24)
        lKey.AddSwapBits(3, 22, 2, 10)
        lKey.AddSwapBits(0, 13, 5, 23)
        lKey.AddSwapBits(4, 14, 4, 29)
        lKey.AddSwapBits(5, 21, 3, 2)
        lKey.AddSwapBits(2, 19, 2, 15)
        lKey.AddSwapBits(4, 8, 2, 28)
        lKey.AddSwapBits(1, 29, 5, 18)
        lKey.AddSwapBits(2, 3, 3, 2)
        lKey.AddSwapBits(1, 13, 3, 26)


        lKey.AddSwapBits(1, 22, 4, 3)
        lKey.AddSwapBits(4, 7, 0, 12)
        lKey.AddSwapBits(2, 18, 3, 0)
        lKey.AddSwapBits(3, 9, 0, 6)
        lKey.AddSwapBits(0, 5, 5, 27)
        lKey.AddSwapBits(5, 15, 4, 6)
        lKey.AddSwapBits(5, 12, 0, 28)
        lKey.AddSwapBits(4, 4, 3, 14)
        lKey.AddSwapBits(2, 1, 1, 7)
        lKey.AddSwapBits(5, 15, 3, 17)

        lKey.AddSwapBits(3, 7, 4, 25)
        lKey.AddSwapBits(0, 14, 4, 23)
        lKey.AddSwapBits(4, 2, 3, 30)
        lKey.AddSwapBits(4, 22, 3, 30)
        lKey.AddSwapBits(3, 10, 4, 20)
        lKey.AddSwapBits(0, 26, 5, 2)
        lKey.AddSwapBits(0, 25, 0, 9)
        lKey.AddSwapBits(2, 9, 2, 3)
        lKey.AddSwapBits(2, 10, 4, 20)
        lKey.AddSwapBits(5, 5, 4, 9)

        lKey.AddSwapBits(2, 23, 5, 7)
        lKey.AddSwapBits(3, 27, 2, 28)
        lKey.AddSwapBits(2, 11, 1, 24)
        lKey.AddSwapBits(1, 2, 5, 21)
        lKey.AddSwapBits(5, 4, 5, 7)
        lKey.AddSwapBits(5, 30, 3, 2)
        lKey.AddSwapBits(4, 21, 5, 10)
        lKey.AddSwapBits(2, 4, 5, 26)
        lKey.AddSwapBits(3, 7, 5, 25)
        lKey.AddSwapBits(1, 24, 2, 8)

        lKey.AddSwapBits(1, 27, 4, 13)
        lKey.AddSwapBits(0, 28, 2, 3)
        lKey.AddSwapBits(2, 11, 5, 13)
        lKey.AddSwapBits(3, 22, 3, 15)
        lKey.AddSwapBits(0, 0, 4, 4)
        lKey.AddSwapBits(3, 10, 4, 4)
        lKey.AddSwapBits(1, 11, 5, 5)
        lKey.AddSwapBits(3, 5, 1, 26)
        lKey.AddSwapBits(2, 23, 5, 17)
        lKey.AddSwapBits(2, 2, 4, 0)

        lKey.AddSwapBits(1, 19, 0, 29)
        lKey.AddSwapBits(5, 0, 1, 17)
        lKey.AddSwapBits(0, 30, 2, 12)
        lKey.AddSwapBits(1, 26, 1, 3)
        lKey.AddSwapBits(1, 29, 2, 29)
        lKey.AddSwapBits(3, 7, 1, 0)
        lKey.AddSwapBits(2, 26, 0, 26)
        lKey.AddSwapBits(1, 28, 5, 2)
        lKey.AddSwapBits(5, 10, 3, 8)
        lKey.AddSwapBits(0, 10, 3, 13)


        lKey.AddSwapBits(4, 12, 3, 13)
        lKey.AddSwapBits(2, 4, 5, 23)
        lKey.AddSwapBits(5, 2, 5, 9)
        lKey.AddSwapBits(5, 21, 1, 2)
        lKey.AddSwapBits(0, 21, 1, 18)
        lKey.AddSwapBits(2, 6, 4, 28)
        lKey.AddSwapBits(3, 13, 4, 9)
        lKey.AddSwapBits(5, 14, 1, 2)
        lKey.AddSwapBits(3, 30, 4, 30)
        lKey.AddSwapBits(3, 26, 5, 16)

        lKey.AddSwapBits(2, 8, 0, 27)
        lKey.AddSwapBits(4, 27, 2, 10)
        lKey.AddSwapBits(2, 3, 1, 30)
        lKey.AddSwapBits(4, 23, 1, 25)
        lKey.AddSwapBits(2, 0, 4, 2)
        lKey.AddSwapBits(2, 22, 2, 27)
        lKey.AddSwapBits(4, 20, 2, 0)
        lKey.AddSwapBits(2, 13, 5, 8)
        lKey.AddSwapBits(0, 16, 0, 30)
        lKey.AddSwapBits(5, 6, 0, 26)

        lKey.AddSwapBits(0, 26, 1, 13)
        lKey.AddSwapBits(5, 11, 4, 28)
        lKey.AddSwapBits(3, 1, 4, 13)
        lKey.AddSwapBits(2, 23, 4, 19)
        lKey.AddSwapBits(3, 12, 4, 15)
        lKey.AddSwapBits(0, 27, 0, 17)
        lKey.AddSwapBits(5, 8, 1, 18)
        lKey.AddSwapBits(3, 27, 4, 5)
        lKey.AddSwapBits(1, 8, 3, 12)
        lKey.AddSwapBits(3, 29, 4, 15)

        lKey.AddSwapBits(0, 20, 4, 14)
        lKey.AddSwapBits(1, 29, 2, 13)
        lKey.AddSwapBits(2, 8, 4, 23)
        lKey.AddSwapBits(2, 30, 2, 0)
        lKey.AddSwapBits(0, 27, 0, 16)
        lKey.AddSwapBits(1, 15, 3, 4)
        lKey.AddSwapBits(0, 21, 4, 2)
        lKey.AddSwapBits(0, 1, 4, 13)
        lKey.AddSwapBits(2, 4, 5, 18)
        lKey.AddSwapBits(5, 3, 4, 23)

        lKey.AddSwapBits(1, 0, 2, 14)
        lKey.AddSwapBits(3, 0, 5, 29)
        lKey.AddSwapBits(1, 4, 2, 21)
        lKey.AddSwapBits(4, 1, 3, 19)
        lKey.AddSwapBits(4, 8, 3, 13)
        lKey.AddSwapBits(3, 14, 2, 16)
        lKey.AddSwapBits(1, 22, 2, 2)
        lKey.AddSwapBits(4, 10, 0, 17)
        lKey.AddSwapBits(4, 20, 3, 0)
        lKey.AddSwapBits(5, 2, 0, 24)

        lKey.AddSwapBits(5, 16, 0, 0)
        lKey.AddSwapBits(5, 2, 2, 8)
        lKey.AddSwapBits(5, 18, 4, 17)
        lKey.AddSwapBits(4, 21, 0, 10)
        lKey.AddSwapBits(0, 16, 1, 2)
        lKey.AddSwapBits(5, 4, 2, 18)
        ' Last entry; once it runs, lKey holds the complete sequence used by every method below.
        ' Adding, removing or reordering entries anywhere in this list changes the sequence, so
        ' the generator side has to change in step.
        lKey.AddSwapBits(2, 4, 1, 8)

    End Sub

    ''' <summary>
    ''' Builds a serial from the private key, licensee, product GUID, expiry date and a
    ''' caller-supplied integer by delegating to lKey.CreateKey. The output therefore depends on the
    ''' swap list set in the constructor. The catch adds no handling of its own: the same exception
    ''' object is thrown again, so its type and message reach the caller.
    ''' </summary>
    Public Function CreateSerial(PrivateKey As String, Licensee As String, ProductCode As Guid, ExpireDate As DateTime, UserData As Integer) As String
        Try
            ' Assigning to the function name sets the return value; nothing else runs after the
            ' Try block, so that value is returned as it is.
            CreateSerial = lKey.CreateKey(PrivateKey, Licensee, ProductCode, ExpireDate, UserData)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns whatever date lKey.GetExpire derives from the serial and licensee, with no private
    ''' key or product code involved, unlike ValidateSerial. There is no Try block here, so any
    ''' exception from GetExpire reaches the caller directly. The other methods reach the same
    ''' outcome by rethrowing.
    ''' </summary>
    Public Function GetExpire(Serial As String, Licensee As String) As DateTime
        GetExpire = lKey.GetExpire(Serial, Licensee)
    End Function

    ''' <summary>
    ''' Checks a serial against the private key, licensee and product GUID through lKey.ValidateKey
    ''' and returns its Boolean result as it is. ExpireDate and UserData are optional and ByRef. A
    ''' caller that omits them gets the defaults, DateTime.MinValue (the value of Nothing for
    ''' DateTime) and 0, passed in temporaries that are then discarded.
    ''' </summary>
    Public Function ValidateSerial(LicenseKey As String, PrivateKey As String, Licensee As String, ProductCode As Guid, Optional ByRef ExpireDate As DateTime = Nothing, Optional ByRef UserData As Integer = 0) As Boolean
        Try
            ' The caller's own ExpireDate and UserData variables are passed along. If
            ' ValidateKey's matching parameters are also ByRef, any values it assigns there reach
            ' the caller even when the result is False.
            ValidateSerial = lKey.ValidateKey(LicenseKey, PrivateKey, Licensee, ProductCode, ExpireDate, UserData)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Passes the serial and licensee to lKey.TestKey and returns its result, needing fewer inputs
    ''' than ValidateSerial because no private key or product code is involved. What counts as valid
    ''' here is decided entirely by TestKey. Exceptions are rethrown exactly as in CreateSerial.
    ''' </summary>
    Public Function SerialDataIsValid(SerialNumber As String, Licensee As String) As Boolean
        Try
            SerialDataIsValid = lKey.TestKey(SerialNumber, Licensee)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
