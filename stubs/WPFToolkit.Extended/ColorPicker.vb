' Stand-in for the Extended WPF Toolkit's ColorPicker (not served): a drop-down of the named
' colours, each with its swatch.
Imports System.Reflection

Public Class ColorPicker
    Inherits ContentControl

    Public Shared ReadOnly SelectedColorProperty As DependencyProperty =
        DependencyProperty.Register("SelectedColor", GetType(Color), GetType(ColorPicker),
            New FrameworkPropertyMetadata(Colors.Black, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSelectedColorChanged))

    Private Shared ReadOnly NamedColors As List(Of KeyValuePair(Of String, Color)) =
        GetType(Colors).GetProperties(BindingFlags.Public Or BindingFlags.Static).Select(Function(p) New KeyValuePair(Of String, Color)(p.Name, CType(p.GetValue(Nothing), Color))).ToList()

    Private ReadOnly _colors As New ComboBox

    ''' <summary>
    ''' This is a plain CLR event, unlike the Extended WPF Toolkit's ColorPicker, where
    ''' SelectedColorChanged is a bubbling routed event, so handlers attached on a parent element
    ''' never hear this one.
    ''' </summary>
    Public Event SelectedColorChanged As RoutedPropertyChangedEventHandler(Of Color)

    Public Sub New()
        For Each named In NamedColors
            Dim swatch As New StackPanel With {.Orientation = Orientation.Horizontal, .Tag = named.Value}
            swatch.Children.Add(New Border With {.Width = 14, .Height = 14, .Margin = New Thickness(0, 0, 4, 0), .Background = New SolidColorBrush(named.Value), .BorderBrush = Brushes.Gray, .BorderThickness = New Thickness(1)})
            swatch.Children.Add(New TextBlock With {.Text = named.Key})
            _colors.Items.Add(swatch)
        Next
        AddHandler _colors.SelectionChanged, Sub() If _colors.SelectedItem IsNot Nothing Then SelectedColor = CType(DirectCast(_colors.SelectedItem, FrameworkElement).Tag, Color)
        Content = _colors
        ShowSelection(SelectedColor)
    End Sub

    Public Property SelectedColor As Color
        Get
            Return CType(GetValue(SelectedColorProperty), Color)
        End Get
        Set(value As Color)
            SetValue(SelectedColorProperty, value)
        End Set
    End Property

    ''' <summary>A colour that has no name leaves the list without a selection.</summary>
    Private Sub ShowSelection(color As Color)
        _colors.SelectedItem = _colors.Items.Cast(Of FrameworkElement)().FirstOrDefault(Function(s) CType(s.Tag, Color) = color)
    End Sub

    Private Shared Sub OnSelectedColorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim picker = DirectCast(d, ColorPicker)
        picker.ShowSelection(CType(e.NewValue, Color))
        picker.OnSelectedColorChanged(New RoutedPropertyChangedEventArgs(Of Color)(CType(e.OldValue, Color), CType(e.NewValue, Color)))
    End Sub

    Private Sub OnSelectedColorChanged(e As RoutedPropertyChangedEventArgs(Of Color))
        RaiseEvent SelectedColorChanged(Me, e)
    End Sub
End Class
