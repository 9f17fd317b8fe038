Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports SysaLix.Common.Constants
Namespace Draw
''' <summary>
''' Класс Images - работы PictureBox
''' </summary>
''' <remarks></remarks>
Public Class Images

#Region "Обрезка рисунка"

    ''' <summary>
    ''' Cropping
    ''' </summary>
    ''' <param name="sourceImage">Объект на форме для показа изображения</param>
    ''' <param name="XCoord">Координата X относительно вехнего левого угла</param>
    ''' <param name="YCoord">Координата Y относительно вехнего левого угла</param>
    ''' <param name="Width">ширина обрезания</param>
    ''' <param name="Height">высота обрезания</param>
    ''' <returns> Bitmap </returns>
    ''' <remarks>
    ''' Me.picImage.Image = Images.Crop(imageTobeCropped,
    '''                                 Integer.Parse(Label7.Text),
    '''                                 Integer.Parse(Label8.Text),
    '''                                 Integer.Parse(Label9.Text),
    '''                                 Integer.Parse(Label10.Text))
    ''' </remarks>
    Public Shared Function Crop(ByVal sourceImage As PictureBox, ByVal XCoord As Integer, ByVal YCoord As Integer, ByVal Width As Integer, ByVal Height As Integer) As Bitmap
        ' Copies the Width x Height region that starts at (XCoord, YCoord) of the picture box
        ' image into a new bitmap at its origin. The caller owns the returned bitmap.
        Try
            ' Negative values make IsValidCropValues throw, and the Catch below wraps that
            ' exception again.
            If IsValidCropValues(XCoord, YCoord, Width, Height) = False Then
                Return Nothing
            End If
            Dim r As New Rectangle(0, 0, Width, Height)
            ' A width or height of 0 passes validation, but Bitmap rejects it, so that case also
            ' ends in the Catch.
            Dim b As New Bitmap(Width, Height)
            ' Create a graphics object 
            Dim g As Graphics = Graphics.FromImage(b)
            'Observe the XCoord and YCoord parameters
            g.DrawImage(sourceImage.Image, r, XCoord, YCoord, Width, Height, GraphicsUnit.Pixel)
            g.Dispose()
            Return b
        Catch ex As Exception
            Throw New Exception("Ошибка в Crop ()" & vbNewLine & _
                                "данные в момент ошибки" & vbNewLine & _
                                "PicImage(объект картинка с которой мы работаем) = " & sourceImage.ToString & vbNewLine & _
                                "XCoord(Координата X относительно вехнего левого угла) = " & XCoord.ToString & vbNewLine & _
                                "YCoord(Координата Y относительно вехнего левого угла) = " & YCoord.ToString & vbNewLine & _
                                "Width(ширина обрезания) = " & Width.ToString & vbNewLine & _
                                "Height(высота обрезания) = " & Height.ToString & vbNewLine & vbNewLine & vbNewLine & _
                                Logger.FixIt.ErrorDetails(ex))
        End Try
    End Function

    ''' <summary>
    ''' Controls validity of the values, which will be returned to the Crop function
    ''' </summary>
    ''' <param name="XCoord">Integer</param>
    ''' <param name="YCoord">Integer</param>
    ''' <param name="Width">Integer</param>
    ''' <param name="Height">Integer</param>
    ''' <returns> - Boolean </returns>
    ''' <remarks></remarks>
    Public Shared Function IsValidCropValues(ByVal XCoord As Integer, ByVal YCoord As Integer, ByVal Width As Integer, ByVal Height As Integer) As Boolean

        ' Only negative values are rejected; zero passes. This function either returns True or
        ' throws.
        Try
            ' The exception thrown here is caught just below and rethrown with the same message
            ' plus the original text.
            If XCoord < 0 Or YCoord < 0 Or Width < 0 Or Height < 0 Then Throw New Exception("Value must be a positive integer." & vbNewLine)
        Catch ex As Exception
            Throw New Exception("Value must be a positive integer." & vbNewLine & _
                  "Exception: " & ex.Message)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Пропорциональный учет
    ''' </summary>
    ''' 
    ''' <param name="picImage">PictureBox</param>
    ''' <returns>Double</returns>
    ''' 
    ''' <remarks>
    ''' THIS FUNCTION DOESN´T HAVE TO BE CALLED IF CENTER CROP IS REQUIRED
    ''' </remarks>
    ''' 
    ''' <example>
    ''' Me.txtRatio.Text = Images.CalculateAspectRatioAndSetDimensions(imageToBeCropped).ToString 'Return the dec ratio in a text box.
    ''' </example> 
    '''
    Public Shared Function CalculateAspectRatioAndSetDimensions(ByVal picImage As PictureBox) As Double
        ' The ratio is always at least 1 (longer side over shorter side). The shorter side of the
        ' control is changed to match. For example an 800x400 image in a box 200 wide gives ratio
        ' 2 and box height 100.
        Dim ratio As Double
        ' A square image takes the Else branch, with ratio 1 and the width set equal to the
        ' height.
        If picImage.Image.Width > picImage.Image.Height Then
            ratio = (picImage.Image.Width / picImage.Image.Height)
            picImage.Height = CInt(picImage.Width / ratio)
        Else
            ratio = (picImage.Image.Height / picImage.Image.Width)
            picImage.Width = CInt(picImage.Height / ratio)
        End If
        Return ratio
    End Function

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="picImage">PictureBox</param>
    ''' <param name="Width">String </param>
    ''' <param name="Height">String</param>
    ''' <param name="CX">ByRef String</param>
    ''' <param name="CY">ByRef String</param>
    ''' <param name="CWidth">ByRef String</param>
    ''' <param name="CHeight">ByRef String</param>
    ''' <remarks>
    ''' THIS FUNCTION RETRUNS THE VALUES THAT ARE FED TO THE CROP() FUNCTION
    ''' </remarks>
    ''' <example>
    ''' CenterCrop(imageToBeCropped, "100", "100", Label7.Text, Label8.Text, Label9.Text, Label10.Text) 'It brings the generated X/Y coordination, witdth and the height so that the image can be cropped.
    ''' </example>
    Public Shared Sub CenterCrop(ByVal picImage As PictureBox, ByVal Width As String, ByVal Height As String, Optional ByRef CX As String = "0", Optional ByRef CY As String = "0", Optional ByRef CWidth As String = "0", Optional ByRef CHeight As String = "0")
        Try
            ' Centers a crop box of the requested size. For example an 800x600 image with
            ' "100","100" gives X=350, Y=250. The results come back as strings through the ByRef
            ' parameters.
            Dim intX As Integer = CInt(picImage.Image.Width / 2)
            ' CInt rounds halves to even, so a width of 101 subtracts 50 and a width of 103
            ' subtracts 52. A box larger than the image gives a negative X or Y, which Crop
            ' rejects.
            intX -= CInt(CType(Width.ToString, Integer) / 2)

            Dim intY As Integer = CInt(picImage.Image.Height / 2)
            intY -= CInt(CType(Height.ToString, Integer) / 2)

            'Assign the values that will be returned to the Crop function
            CX = intX.ToString
            CY = intY.ToString
            CWidth = Width
            CHeight = Height
        Catch ex As Exception
            ' A Width or Height that is not numeric ends here.
            Throw New Exception("Value must be a positive integer." & vbNewLine & _
                                  "Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="picImage">PictureBox</param>
    ''' <param name="MaxRatio">Single</param>
    ''' <param name="CWidth">ByRef String</param>
    ''' <param name="CHeight">ByRef String</param>
    ''' <remarks>
    ''' THIS FUNCTION RETRUNS THE VALUES THAT ARE FED TO THE CROP() FUNCTION
    ''' </remarks>
    ''' <example>
    ''' MaxCrop(imageToBeCropped, 1.777, Label7.Text, Label8.Text) 'It brings the generated X - Y coordination, the witdth and the height so that the image can be cropped.
    ''' </example>
    Public Shared Sub MaxCrop(ByVal picImage As PictureBox, ByVal MaxRatio As Single, Optional ByRef CWidth As String = "", Optional ByRef CHeight As String = "")
        Try
            ' Finds the largest box with a width/height of MaxRatio that fits the image. For
            ' example 1920x1000 at 1.777 gives 1777x1000, and 1000x1000 gives 1000x563. Only the
            ' size is returned, not X or Y.
            If MaxRatio <= picImage.Image.Width / picImage.Image.Height Then
                CWidth = CInt(picImage.Image.Height * MaxRatio).ToString
                CHeight = picImage.Image.Height.ToString
            Else
                CHeight = CInt(picImage.Image.Width / MaxRatio).ToString
                CWidth = picImage.Image.Width.ToString
            End If
        Catch ex As Exception
            Throw New Exception("Exception: " & ex.Message)
        End Try

    End Sub

#End Region

#Region "Сохранение и загрузка"

    ''' <summary>
    ''' Сохретить рисунок
    ''' </summary>
    ''' 
    ''' <param name="picImage">PictureBox</param>
    ''' <param name="sFile">String</param>
    ''' <param name="ImageFormat">String (Bmp ,  Jpeg, Tiff, Gif)</param>
    ''' <param name="JpegQuality">качество jpeg</param>
    ''' <param name="Thumbnail">если сохранять больше чем png</param>
    ''' <param name="ThumbWidth">ширина</param>
    ''' <param name="ThumbHeight">высота</param>
    ''' 
    ''' <remarks></remarks>
    ''' 
    ''' <example>
    ''' Images.ImageSaveAs(picImage, "C:\Temp\saved.jpeg", "Jpeg", "50", True, "50", "50") 'Save a copy of the source image
    ''' MessageBox.Show("Done! The image was saved to " & """C:\Temp\saved.jpeg""", "Saved Image", MessageBoxButtons.OK, MessageBoxIcon.Information)
    ''' </example>
    '''
    Public Shared Sub ImageSaveAs(ByVal picImage As PictureBox, ByVal sFile As String, ByVal ImageFormat As String, Optional ByVal JpegQuality As String = "50", Optional ByVal Thumbnail As Boolean = False, Optional ByVal ThumbWidth As String = "50", Optional ByVal ThumbHeight As String = "50")
        'Quality of the Thumbnail
        Dim byQuality As Integer
        ' A JpegQuality that is not numeric throws here, outside the Try below.
        byQuality = CType(JpegQuality, Integer)
        'Supplies information about the available image encoders
        Dim encoders As Imaging.ImageCodecInfo()
        encoders = ImageCodecInfo.GetImageEncoders
        'Specifies the file format for saving an image
        Dim ImageF As Imaging.ImageFormat
        ' Matching is case sensitive, and any unknown name falls back to JPEG.
        Select Case ImageFormat
            Case "Bmp"
                ImageF = Imaging.ImageFormat.Bmp
            Case "Jpeg"
                ImageF = Imaging.ImageFormat.Jpeg
            Case "Tiff"
                ImageF = Imaging.ImageFormat.Tiff
            Case "Gif"
                ImageF = Imaging.ImageFormat.Gif
            Case Else
                ImageF = Imaging.ImageFormat.Jpeg
        End Select
        'stores a set of parameters for an image encoder
        Dim ImageParams As EncoderParameters
        ImageParams = New Imaging.EncoderParameters(1)
        'Provides advanced properties for Encoder Class
        Dim EncoderThumb As Imaging.EncoderParameter
        EncoderThumb = New Imaging.EncoderParameter _
            (System.Drawing.Imaging.Encoder.Quality, CType(byQuality, Long))

        Try
            ' The thumbnail path always writes JPEG with the encoder at index
            ' Constants.ImageType.Jpeg of the encoder list, whatever ImageFormat says. The quality
            ' setting is used only on this path.
            If Thumbnail Then
                With picImage
                    ' This call only resizes the control. The thumbnail keeps the exact ThumbWidth
                    ' x ThumbHeight, even if that changes the image proportions.
                    CalculateAspectRatioAndSetDimensions(picImage)
                    Dim ThumbNailHeight As Integer = CType(ThumbHeight, Integer)
                    Dim ThumbNailWidth As Integer = CType(ThumbWidth, Integer)
                    With .Image
                        ImageParams.Param(0) = EncoderThumb
                        Using thumb As Image = .GetThumbnailImage(ThumbNailWidth, ThumbNailHeight, Nothing, Nothing)
                            thumb.Save(sFile, encoders(Constants.ImageType.Jpeg), ImageParams)
                        End Using
                    End With
                End With
            Else
                ' Saving here uses the default encoder settings, so JpegQuality has no effect.
                picImage.Image.Save(sFile, ImageF)
            End If
        Catch ex As Exception
            Throw New Exception("Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Загрузить рисунок 
    ''' </summary>
    ''' 
    ''' <param name="FileName">String Название файла</param>
    ''' <returns>PictureBox</returns>
    '''  
    ''' <remarks></remarks>
    ''' 
    ''' <example>
    ''' PictureBox imageTobeCropped = Images.LoadImageFile("C:\My Documents\bg.jpg").Image;
    ''' </example>
    ''' 
    Public Shared Function LoadImageFile(ByVal FileName As String) As PictureBox
        Try
            Dim Temp As New PictureBox
            ' Image.FromFile keeps the file locked for as long as the image is alive.
            Temp.Image = Image.FromFile(FileName)
            Return Temp
        Catch ex As Exception
            Throw New Exception("Exception: " & ex.Message)
        End Try
    End Function

#End Region

End Class
End Namespace
