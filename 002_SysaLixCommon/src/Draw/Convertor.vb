Imports System
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.IO
Imports System.Drawing.Imaging
Namespace Draw
''' <summary>
''' Класс Convertor - преобразования изображений
''' </summary>
''' <remarks></remarks>
Public Class Convertor

    ''' <summary>
''' Convert a system.drawing.image into a memorystream using specified compression and/or new size.
''' Returns a memorystream containing the modified image. Note the memorystream must be closed
''' and disposed manually.
''' </summary>
''' <param name="source">The source image to be processed</param>
''' <param name="quality">The <b>inverse</b> of the compression level. Typical values range from 100 (near raw quality but low compression ratio)
''' to 50 (the default for most applications but clay-like block artifacts) to 20 (highly compressed and blurry)</param>
''' <param name="resizeWidth">The width the picture will be resized to. Pass 0 to use the picture's original width.</param>
''' <param name="resizeHeight">The height the picture will be resized to. Pass 0 to use the picture's original height.</param>
''' <returns>Returns a <b>memorystream</b> containing the converted file. Note that this must be closed and disposed manually.</returns>
''' <remarks></remarks>
    Public Shared Function ConvertImageToStream(ByVal source As System.Drawing.Image, ByVal quality As Integer, ByVal resizeWidth As Integer, ByVal resizeHeight As Integer) As MemoryStream

        ' The caller owns this stream and must close it.
        Dim stream As New MemoryStream

        Dim imageParams As New EncoderParameters(1)
        ' The value is passed as Int64 because the JPEG encoder reads Quality as a long value.
        imageParams.Param(0) = New EncoderParameter(Encoder.Quality, CType(quality, Int64))

        Dim JpegEncoder As ImageCodecInfo = Nothing

        Dim encoders As ImageCodecInfo() = ImageCodecInfo.GetImageEncoders()

        ' The first encoder with the JPEG MIME type is used. If none is found, JpegEncoder stays
        ' Nothing.
        For Each ImageCodecInfo As ImageCodecInfo In encoders
            If ImageCodecInfo.MimeType = "image/jpeg" Then
                JpegEncoder = ImageCodecInfo
                Exit For
            End If
        Next ImageCodecInfo

        ' The image is resized only when both dimensions are positive. If either one is 0, the
        ' image is encoded at its original size.
        If resizeHeight > 0 AndAlso resizeWidth > 0 Then

            ' The target bitmap takes the default 32bpp ARGB format, since Graphics cannot draw on an
            ' indexed one such as a GIF's, and the output is JPEG anyway.
            Dim bmp As New Bitmap(resizeWidth, resizeHeight)

            With Graphics.FromImage(bmp)
                .InterpolationMode = InterpolationMode.HighQualityBicubic

                ' The scale maps the full source onto the target size. For example 800x600 into
                ' 400x300 scales both axes by 0.5.
                .ScaleTransform(CType(resizeWidth, Single) / CType(source.Width, Single), _
                CType(resizeHeight, Single) / CType(source.Height, Single))

                Dim rectangle As New Rectangle(0, 0, source.Size.Width, source.Size.Height)

                ' Both rectangles are the source size, and the transform above does the actual
                ' resizing.
                .DrawImage(source, rectangle, rectangle, GraphicsUnit.Pixel)

                .Dispose()
            End With

            ' The output is always JPEG, whatever the source format was.
            bmp.Save(stream, JpegEncoder, imageParams)
            bmp.Dispose()

        Else
            source.Save(stream, JpegEncoder, imageParams)
        End If

        Return stream

    End Function

''' <summary>
''' Convert a system.drawing.image into another system.drawing.image using specified compression and/or new size.
''' </summary>
''' <param name="source">The source image to be processed</param>
''' <param name="quality">The <b>inverse</b> of the compression level. Typical values range from 100 (near raw quality but low compression ratio)
''' to 50 (the default for most applications but clay-like block artifacts) to 20 (highly compressed and blurry)</param>
''' <param name="resizeWidth">The width the picture will be resized to. Pass 0 to use the picture's original width.</param>
''' <param name="resizeHeight">The height the picture will be resized to. Pass 0 to use the picture's original height.</param>
''' <returns>Returns a new image with the appropriate modifications.</returns>
''' <remarks></remarks>
    Public Shared Function ConvertImage(ByVal source As System.Drawing.Image, ByVal quality As Integer, ByVal resizeWidth As Integer, ByVal resizeHeight As Integer) As System.Drawing.Image

        ' The image is always re-decoded from JPEG, so the quality loss applies even when no
        ' resize is asked for.
        Dim stream As MemoryStream = ConvertImageToStream(source, quality, resizeWidth, resizeHeight)
        ' The stream stays open, as the image reads from it for as long as it lives.
        Dim returnImage As System.Drawing.Image = System.Drawing.Image.FromStream(stream)

        Return returnImage

    End Function

End Class
End Namespace
