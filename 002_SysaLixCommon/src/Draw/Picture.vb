' A form that, when given a fileName, captures the active window into picImage, creates the target
' directory and saves the capture there as JPEG through Images.ImageSaveAs. It then closes itself.
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms
Imports SysaLix.Common.IO.FilesAndDir
Imports System.IO
Namespace Draw
''' <summary>
''' Пикча
''' </summary>
''' <remarks></remarks>
Public Class Picture
    Inherits System.Windows.Forms.Form
    Public fileName As String

    Public Sub New()
        MyBase.New()

        'Этот вызов является обязательным для конструктора форм Windows Form Designer.
        InitializeComponent()

    End Sub

    Public Sub Picture_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' An empty fileName skips everything, so the form loads and stays open. Since Thumbnail is
        ' False, ImageSaveAs ignores the quality of 100 and uses the default JPEG save.
        If fileName <> "" Then
            Me.Hide()
            Try
                With Me.picImage
                    .Image = ScreenCapture.GrabActiveWindow
                    .SizeMode = PictureBoxSizeMode.Normal
                End With
                CreateDir(Path.GetDirectoryName(fileName), "")
                Images.ImageSaveAs(Me.picImage, Me.fileName, "Jpeg", 100, False, "50", "50")
                ' Close also disposes the shown form.
                Me.Close()
            Catch ex As Exception
                Throw New Exception("Неправильные данные  - " & vbNewLine & _
                                    "fileName - " & Me.fileName & vbNewLine & _
                                    Logger.FixIt.ErrorDetails(ex))
            End Try
        End If
    End Sub

End Class
End Namespace
