' Stand-in for the third-party WPF ColorPicker control, which no package registry serves.
' It holds only the members this project uses: SelectedColor and SelectedColorChanged,
' and shows the selected colour as a plain swatch.
Public Class ColorPicker
    Inherits UserControl

    Public Shared ReadOnly SelectedColorProperty As DependencyProperty = DependencyProperty.Register(
        "SelectedColor", GetType(Color), GetType(ColorPicker),
        New FrameworkPropertyMetadata(Colors.Black, AddressOf OnSelectedColorChanged))

    Public Shared ReadOnly SelectedColorChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent(
        "SelectedColorChanged", RoutingStrategy.Bubble,
        GetType(RoutedPropertyChangedEventHandler(Of Color)), GetType(ColorPicker))

    Private ReadOnly swatch As New Border With {.Width = 390, .Height = 170,
                                                .BorderBrush = Brushes.Gray, .BorderThickness = New Thickness(1)}

    Public Sub New()
        swatch.Background = New SolidColorBrush(SelectedColor)
        Content = swatch
    End Sub

    Public Property SelectedColor As Color
        Get
            Return CType(GetValue(SelectedColorProperty), Color)
        End Get
        Set(value As Color)
            SetValue(SelectedColorProperty, value)
        End Set
    End Property

    Public Custom Event SelectedColorChanged As RoutedPropertyChangedEventHandler(Of Color)
        AddHandler(value As RoutedPropertyChangedEventHandler(Of Color))
            MyBase.AddHandler(SelectedColorChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedPropertyChangedEventHandler(Of Color))
            MyBase.RemoveHandler(SelectedColorChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of Color))
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

    Private Shared Sub OnSelectedColorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim picker = CType(d, ColorPicker)
        picker.swatch.Background = New SolidColorBrush(CType(e.NewValue, Color))
        picker.RaiseEvent(New RoutedPropertyChangedEventArgs(Of Color)(
            CType(e.OldValue, Color), CType(e.NewValue, Color), SelectedColorChangedEvent))
    End Sub
End Class
