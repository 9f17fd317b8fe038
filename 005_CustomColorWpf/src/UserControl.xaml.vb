' Wraps a color square as a reusable cell and passes its left mouse press on to listeners as
' LeftButtonDown.
Imports System.Windows.Input

Public Class UserControl
    Public Event LeftButtonDown As EventHandler

    Private Sub UserControlMouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    End Sub

    Private Sub UserControlMouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' Sends no event data, so listeners work from the sender, which is this cell.
        RaiseEvent LeftButtonDown(Me, Nothing)
    End Sub

    Private Sub UserControlMouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)

    End Sub
End Class
