Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Forms
Imports SysaLix.Common
Imports SysaLix.Common.Draw
Imports Xunit

Public Class ImagesTests

    ' 8x4: the left half red, the right half blue.
    Private Shared Function TwoColours() As Bitmap
        ' The 8x4 size puts the colour boundary at x = 4. Every crop, resize and pixel check below
        ' relies on the right half being exactly the columns 4 to 7.
        Dim image As New Bitmap(8, 4)
        ' The Using block disposes the Graphics before the bitmap is returned. The caller owns the
        ' returned bitmap.
        Using g As Graphics = Graphics.FromImage(image)
            g.Clear(Color.Red)
            ' The fill starts at x = 4 and is 4 wide and 4 high, so it covers columns 4 to 7 on
            ' every row. Columns 0 to 3 keep the red from Clear.
            g.FillRectangle(Brushes.Blue, 4, 0, 4, 4)
        End Using
        Return image
    End Function

    <Fact>
    Public Sub ImagesAreCroppedSizedSavedAndLoadedBack()
        ' Width 200 is set first because the aspect-ratio call derives Height from it. The 8:4
        ' image gives 200 / 2 = 100, as asserted below.
        Dim box As New PictureBox With {.Image = TwoColours(), .Width = 200}
        ' Cropping from x = 4 with width 4 takes exactly the blue half, so pixel (0,0) of the
        ' result is blue.
        Dim crop As Bitmap = Images.Crop(box, 4, 0, 4, 4)
        Assert.Equal(New Size(4, 4), crop.Size)
        Assert.Equal(Color.Blue.ToArgb(), crop.GetPixel(0, 0).ToArgb())
        ' xUnit's Throws requires the exact type, so a negative x must surface as a plain
        ' Exception, not a subclass.
        Assert.Throws(Of Exception)(Function() Images.Crop(box, -1, 0, 4, 4))

        ' 8 / 4 gives 2.0. The same call sets box.Height, which the next assert checks.
        Assert.Equal(2.0, Images.CalculateAspectRatioAndSetDimensions(box))
        Assert.Equal(100, box.Height)
        ' The four strings are filled by the crop calls and receive the crop rectangle as text.
        Dim x, y, w, h As String
        x = "" : y = "" : w = "" : h = ""
        ' A 4x2 box centred in the 8x4 image starts at x = (8 - 4) / 2 = 2 and y = (4 - 2) / 2 =
        ' 1. Width and height stay "4" and "2".
        Images.CenterCrop(box, "4", "2", x, y, w, h)
        Assert.Equal({"2", "1", "4", "2"}, {x, y, w, h})
        ' With ratio 1.0, the height of 4 is the limit, so the largest square inside 8x4 is 4x4.
        ' With ratio 4.0, the full width of 8 gives a height of 8 / 4 = 2, which fits.
        Images.MaxCrop(box, 1.0F, w, h)
        Assert.Equal({"4", "4"}, {w, h})
        Images.MaxCrop(box, 4.0F, w, h)
        Assert.Equal({"8", "2"}, {w, h})

        ' The temporary folder comes from LoggingTests.NewDir. It is deleted in Finally even when
        ' an assert fails.
        Dim folder As String = LoggingTests.NewDir()
        Try
            ' Each file is named after format.ToString(), for example "saved.Jpeg". The format is
            ' checked by RawFormat's Guid, not by the name.
            For Each format As ImageFormat In {ImageFormat.Bmp, ImageFormat.Jpeg, ImageFormat.Tiff, ImageFormat.Gif}
                Dim file As String = Path.Combine(folder, "saved." & format.ToString())
                Images.ImageSaveAs(box, file, format.ToString())
                ' Each loaded image is disposed inside the loop, before the folder is deleted.
                Using loaded As Image = Images.LoadImageFile(file).Image
                    Assert.Equal(format.Guid, loaded.RawFormat.Guid)
                    Assert.Equal(New Size(8, 4), loaded.Size)
                    ' Only the BMP round trip is compared pixel by pixel, since BMP keeps colours
                    ' without loss. Pixel (6,1) lies in the blue half.
                    If format.Equals(ImageFormat.Bmp) Then Assert.Equal(Color.Blue.ToArgb(), CType(loaded, Bitmap).GetPixel(6, 1).ToArgb())
                End Using
            Next
            ' A thumbnail is JPEG at the size asked for, whatever the format named.
            Images.ImageSaveAs(box, Path.Combine(folder, "thumb"), "Bmp", "80", True, "6", "3")
            ' The thumbnail path has no extension. The assert shows it comes back as JPEG at the
            ' 6x3 passed as the last two arguments.
            Using loaded As Image = Images.LoadImageFile(Path.Combine(folder, "thumb")).Image
                Assert.Equal(ImageFormat.Jpeg.Guid, loaded.RawFormat.Guid)
                Assert.Equal(New Size(6, 3), loaded.Size)
            End Using
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ImagesAreReencodedAsJpegAndResized()
        ' Quality 90 and a 4x2 target halve each side. Column 3 of the result then comes from the
        ' blue half.
        Dim resized As Image = Convertor.ConvertImage(TwoColours(), 90, 4, 2)
        Assert.Equal(ImageFormat.Jpeg.Guid, resized.RawFormat.Guid)
        Assert.Equal(New Size(4, 2), resized.Size)
        ' Only the blue channel's strength is checked, not an exact colour, since JPEG encoding
        ' and scaling blend neighbouring pixels.
        Assert.True(CType(resized, Bitmap).GetPixel(3, 1).B > 200)
        ' Passing 0 for both sizes keeps the original 8x4, as the assert shows.
        Using stream As MemoryStream = Convertor.ConvertImageToStream(TwoColours(), 90, 0, 0)
            ' The stream is rewound because Image.FromStream reads from the current position.
            stream.Position = 0
            Assert.Equal(New Size(8, 4), Image.FromStream(stream).Size)
        End Using
        ' A GIF is indexed, and the resized copy is still drawn.
        Using gif As New MemoryStream
            ' Saving as GIF yields an indexed-palette image. The assert checks that ConvertImage
            ' still returns a 4x2 copy from such a source.
            TwoColours().Save(gif, ImageFormat.Gif)
            Assert.Equal(New Size(4, 2), Convertor.ConvertImage(Image.FromStream(gif), 90, 4, 2).Size)
        End Using

        Dim codec As ImageCodecInfo = Lanvavel.WPF.Graphics.Helper.GetEncoder(ImageFormat.Png)
        Using stream As New MemoryStream
            ' Passing Nothing for the encoder parameters uses the codec's defaults.
            TwoColours().Save(stream, codec, Nothing)
            stream.Position = 0
            Assert.Equal(ImageFormat.Png.Guid, Image.FromStream(stream).RawFormat.Guid)
        End Using
        ' A freshly made Guid matches no installed codec, so the lookup returns Nothing.
        Assert.Null(Lanvavel.WPF.Graphics.Helper.GetEncoder(New ImageFormat(Guid.NewGuid())))
    End Sub

    <Fact>
    Public Sub ColoursConvertToAndFromText()
        ' Each component becomes two uppercase hex digits: 10 is 0A, 200 is C8 and 5 is 05.
        Assert.Equal("#0AC805", ColorConversion.RgbToHex(10, 200, 5))
        Assert.Equal("#80FF0000", ColorConversion.ARgbToHex(128, 255, 0, 0))
        ' With eight digits the first pair is alpha. With six digits, as in the next line, alpha
        ' is 255.
        Assert.Equal(Color.FromArgb(128, 255, 0, 0), ColorConversion.HexToRGB("#80FF0000"))
        Assert.Equal(Color.FromArgb(255, 10, 200, 5), ColorConversion.HexToRGB("#0AC805"))
        ' A three-digit short form is not expanded; it yields Color.Black.
        Assert.Equal(Color.Black, ColorConversion.HexToRGB("#123"))

        ' Color.ToString gives "Color [A=128, R=1, G=2, B=3]" for an ARGB colour, and this text
        ' parses back to the same colour.
        Assert.Equal(Color.FromArgb(128, 1, 2, 3), ColorConversion.ColorStringToColor(Color.FromArgb(128, 1, 2, 3).ToString()))
        ' A bare comma list of three numbers gives an opaque colour.
        Assert.Equal(Color.FromArgb(1, 2, 3), ColorConversion.ColorStringToColor("1, 2, 3"))
        ' A named colour's text, "Color [Red]", maps back to the named Color.Red.
        Assert.Equal(Color.Red, ColorConversion.ColorStringToColor(Color.Red.ToString()))
        ' Brackets with nothing inside yield an empty colour.
        Assert.True(ColorConversion.ColorStringToColor("[]").IsEmpty)
        ' 300 is outside the 0 to 255 range of a component, so parsing must fail with a plain
        ' Exception.
        Assert.Throws(Of Exception)(Function() ColorConversion.ColorStringToColor("1, 2, 300"))
    End Sub

    ''' <summary>
    ''' Settings gives the grid a single property to select, starting at 1.2.3.4.
    ''' </summary>
    Private Class Settings
        Public Property Version As New ApplicationVersion With {.Major = 1, .Minor = 2, .Build = 3, .Private = 4}
    End Class

    <Fact>
    Public Sub ApplicationVersionIsEditedInAPropertyGridAsText()
        Dim settings As New Settings
        ' The grid is placed on a shown form before SelectedObject is set, so its rows exist when
        ' SelectedGridItem is read.
        Using form As New Form, grid As New PropertyGrid With {.Dock = DockStyle.Fill}
            form.Controls.Add(grid)
            form.Show()
            grid.SelectedObject = settings
            Dim item As GridItem = grid.SelectedGridItem
            ' The converter comes from the property's descriptor. It renders the four parts joined
            ' by dots.
            Dim converter As TypeConverter = item.PropertyDescriptor.Converter
            Assert.Equal("Version", item.Label)
            Assert.Equal("1.2.3.4", converter.ConvertToString(item.Value))
            ' Four child items mean the row expands into Major, Minor, Build and Private.
            Assert.Equal(4, item.GridItems.Count)

            ' What the grid does with the text typed into the row.
            item.PropertyDescriptor.SetValue(settings, converter.ConvertFromString("5.6.7.8"))
            ' Refresh makes the grid read the value back from the object.
            grid.Refresh()
            Assert.Equal("5.6.7.8", converter.ConvertToString(grid.SelectedGridItem.Value))
            ' Private is a Short, hence the 8S literal.
            Assert.Equal(8S, settings.Version.Private)
            ' Text with only two parts is rejected with a FormatException.
            Assert.Throws(Of FormatException)(Function() converter.ConvertFromString("5.6"))
        End Using
    End Sub

End Class
