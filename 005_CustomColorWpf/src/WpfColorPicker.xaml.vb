' Runs a window for choosing a color, either from a grid of cells filled with the named WPF
' brushes or from a color picker and a hex text box. Clicking a cell or moving the picker updates
' the window background and MeColor and raises NewColor. Pressing Enter in the text box commits
' the typed value through SetColor. Closing raises ExitColor with the current background and the
' IsEsc flag. StrColor should be set before the window loads, because Window_Loaded uses it as the
' starting value.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports System.Reflection
Imports System.Windows.Controls.Canvas
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Public Class WpfColorPicker

#Region "属性"
    ''' <summary>
    ''' Holds the latest brush chosen by a cell click, a picker change or committed text.
    ''' </summary>
    Public MeColor As SolidColorBrush

    ''' <summary>
    ''' Holds the hex text shown on load, and later the last committed value in the #AARRGGBB form
    ''' that Color.ToString produces.
    ''' </summary>
    Public StrColor As String = ""

    ''' <summary>
    ''' Is passed with ExitColor; Escape and the save handler set it True, and the close button sets
    ''' it False.
    ''' </summary>
    Public IsEsc As Boolean = False
    Private Frame As UserControl
    ''' <summary>
    ''' Stays False until Window_Loaded finishes, so picker changes made during setup do not raise
    ''' NewColor.
    ''' </summary>
    Private _isLoaded As Boolean = False

#End Region

#Region "事件"
    Public Event NewColor(ByVal color As SolidColorBrush)
    Public Event ExitColor(ByVal color As SolidColorBrush, ByVal esc As Boolean)

#End Region

#Region "方法"

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Collects the static Brushes properties. After the decrement below, colorCount is the
        ' last index, so cells are filled from the end of the list backward.
        Dim brushList As New ArrayList()
        Dim colorCount = 0
        For Each brushInfo As PropertyInfo In GetType(Brushes).GetProperties()
            colorCount += 1
            brushList.Add(brushInfo)
        Next
        colorCount -= 1

        For topI As Integer = 0 To 15
            For leftI As Integer = 0 To 10
                Frame = New UserControl
                ' Lays cells on a 29-pixel grid of up to 11 columns and 16 rows; for example,
                ' leftI 2 and topI 1 give a margin of (62, 31).
                Frame.Margin = New System.Windows.Thickness(4 + 29 * leftI, 2 + topI * 29, 0, 0)

                Try
                    ' Each property is static, so GetValue takes no target object and no index.
                    Frame.square.Fill = CType(brushList(colorCount).GetValue(Nothing, Nothing), SolidColorBrush)
                    Frame.ToolTip = brushList(colorCount).Name

                    AddHandler Frame.LeftButtonDown, AddressOf frame_LeftButtonDown
                    AddHandler Frame.MouseDoubleClick, AddressOf BtnSaveColorClick
                Catch ex As Exception

                End Try

                colorCanvas.Children.Add(Frame)
                colorCount -= 1
                ' An index of -1 means every brush has been placed, so both loops stop early.
                If colorCount = -1 Then
                    Exit For
                End If
            Next
            If (colorCount = -1) Then
                Exit For
            End If
        Next

        Width = 400
        ColorPicker.Margin = New Thickness(2, 419, 0, 0)
        Height = 599

        ' Shows the caller's starting color; SetColor applies it only when it is a valid #AARRGGBB
        ' string.
        txtColor.Text = StrColor.ToString
        SetColor()

        _isLoaded = True

    End Sub

    Private Sub frame_LeftButtonDown(ByVal obj As Object, ByVal e As MouseButtonEventArgs)
        ' Frame is reused to hold the clicked cell.
        Frame = CType(obj, UserControl)

        txtColor.Text = Frame.square.Fill.ToString
        ' The fill text has the #AARRGGBB form that HexToRgb expects.
        ColorPicker.SelectedColor = HexToRgb(Frame.square.Fill.ToString)

        Background = Frame.square.Fill
        MeColor = Frame.square.Fill

        RaiseEvent NewColor(Background)
    End Sub

    Private Sub Window_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        DragMove()
    End Sub

    Private Sub ColorPicker_SelectedColorChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Color))
        ' Ignores changes made while loading, such as the one SetColor makes from StrColor.
        If Not _isLoaded Then
            Exit Sub
        End If

        txtColor.Text = ColorPicker.SelectedColor.ToString
        Dim b As New SolidColorBrush()
        b.Color = Color.FromArgb(ColorPicker.SelectedColor.A, _
                                      ColorPicker.SelectedColor.R, _
                                      ColorPicker.SelectedColor.G, _
                                      ColorPicker.SelectedColor.B)

        Background = b
        MeColor = b
        RaiseEvent NewColor(b)
    End Sub

    ''' <summary>
    ''' Reads an #AARRGGBB string two hex digits at a time with 1-based Mid; for example, #FF102030
    ''' gives A 255, R 16, G 32 and B 48. It does not check its input; SetColor checks the text
    ''' before calling it.
    ''' </summary>
    Public Shared Function HexToRgb(hexColor As String) As Color
        Dim r As Byte, g As Byte, b As Byte, a As Byte
        hexColor = hexColor.Replace("#", "")
        a = CByte("&H" & Mid(hexColor, 1, 2))
        r = CByte("&H" & Mid(hexColor, 3, 2))
        g = CByte("&H" & Mid(hexColor, 5, 2))
        b = CByte("&H" & Mid(hexColor, 7, 2))
        Return Color.FromArgb(a, r, g, b)
    End Function

    Private Sub WindowKeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        If (e.Key = System.Windows.Input.Key.Escape) Then
            IsEsc = True
            ' Escape reports the current background with esc set to True.
            RaiseEvent ExitColor(Background, IsEsc)
            Close()
        End If
    End Sub

    Private Sub TxtColorKeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        If (e.Key = System.Windows.Input.Key.Enter) Then
            SetColor()
        End If
    End Sub

    Public Sub SetColor()

        ' An empty box becomes a lone '#', which then fails the length check below.
        If txtColor.Text.Length = 0 Then
            txtColor.Text = "#"
        End If

        ' Requires a '#' plus eight digits, such as #FF00FF00, before anything is applied.
        If txtColor.Text.Length < 9 Then
            Exit Sub
        End If

        If txtColor.Text.IndexOf("#", StringComparison.Ordinal) <> 0 Then
            Exit Sub
        End If

        ' The eight characters after the '#' must be hex digits.
        Dim argb As UInteger
        If Not UInteger.TryParse(txtColor.Text.Substring(1), System.Globalization.NumberStyles.AllowHexSpecifier, Nothing, argb) Then
            Exit Sub
        End If

        ColorPicker.SelectedColor = HexToRgb(txtColor.Text.Trim())

        Dim b As New SolidColorBrush()
        b.Color = Color.FromArgb(ColorPicker.SelectedColor.A, _
                                      ColorPicker.SelectedColor.R, _
                                      ColorPicker.SelectedColor.G, _
                                      ColorPicker.SelectedColor.B)

        Background = b
        MeColor = b
        ' Only committed text updates StrColor and lblOldColor; picker moves and cell clicks
        ' change just the background and MeColor.
        StrColor = ColorPicker.SelectedColor.ToString

        lblOldColor.Background = b
        lblOldColor.Content = " " + b.ToString + " "
    End Sub


    Private Sub BtnCloseClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The close button reports esc as False.
        IsEsc = False
        RaiseEvent ExitColor(Background, IsEsc)
        Close()
    End Sub

    Private Sub BtnSaveColorClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        IsEsc = True
        RaiseEvent ExitColor(Background, IsEsc)
        Close()
    End Sub

#End Region

End Class
