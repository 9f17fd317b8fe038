Imports SysaLix.Common
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Namespace Global.Lanvavel.WPF.Graphics
   Public Class Helper 


      ' Copied from Microsoft's MSDN article Types of Image Codecs that Run Under GDI+
      Public Shared Function GetEncoder(ByVal format As ImageFormat) As ImageCodecInfo
         For Each codec As ImageCodecInfo In ImageCodecInfo.GetImageEncoders()
            If codec.FormatID = format.Guid Then
               Return codec
            End If 'End if
         Next
         Return Nothing
      End Function

   End Class
End Namespace
