Imports System.Drawing
Imports System.Windows.Forms

Namespace Draw
''' <summary>
''' Снимок экрана
''' </summary>
Public Class ScreenCapture

    ''' <summary>
    ''' Снимок активного окна приложения; если активного окна нет - всего основного экрана.
    ''' </summary>
    Public Shared Function GrabActiveWindow() As Image
        Dim area As Rectangle = Screen.PrimaryScreen.Bounds
        If Form.ActiveForm IsNot Nothing Then area = Form.ActiveForm.Bounds
        Dim shot As New Bitmap(area.Width, area.Height)
        Using g As Graphics = Graphics.FromImage(shot)
            g.CopyFromScreen(area.Location, Point.Empty, area.Size)
        End Using
        Return shot
    End Function

End Class
End Namespace
