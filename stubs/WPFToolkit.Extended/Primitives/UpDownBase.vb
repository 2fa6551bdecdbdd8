' Stand-in for the Extended WPF Toolkit's UpDownBase (not served): a text box with up and down
' buttons holding a Value of type T.
Imports System.Windows.Controls.Primitives

Namespace Primitives
    Public MustInherit Class UpDownBase(Of T)
        Inherits ContentControl

        Public Shared ReadOnly ValueProperty As DependencyProperty =
            DependencyProperty.Register("Value", GetType(T), GetType(UpDownBase(Of T)),
                New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnValueChanged, AddressOf OnCoerceValue))

        Private ReadOnly _text As New TextBox With {.VerticalContentAlignment = VerticalAlignment.Center}

        ''' <summary>
        ''' A plain CLR event in this stub, where the toolkit's ValueChanged is a routed event, so
        ''' it neither bubbles nor works with XAML event setters.
        ''' </summary>
        Public Event ValueChanged As RoutedPropertyChangedEventHandler(Of Object)

        Protected Sub New()
            ' Only these two buttons step the value here; the toolkit also steps it with the Up
            ' and Down keys and the mouse wheel.
            Dim up As New RepeatButton With {.Content = "▲", .FontSize = 7, .Padding = New Thickness(2, 0, 2, 0)}
            Dim down As New RepeatButton With {.Content = "▼", .FontSize = 7, .Padding = New Thickness(2, 0, 2, 0)}
            AddHandler up.Click, Sub() OnIncrement()
            AddHandler down.Click, Sub() OnDecrement()
            AddHandler _text.LostFocus, Sub() CommitText()
            AddHandler _text.KeyDown, Sub(s, e) If e.Key = Input.Key.Enter Then CommitText()
            Dim buttons As New UniformGrid With {.Rows = 2, .Columns = 1}
            buttons.Children.Add(up)
            buttons.Children.Add(down)
            Dim panel As New DockPanel
            DockPanel.SetDock(buttons, Dock.Right)
            panel.Children.Add(buttons)
            panel.Children.Add(_text)
            Content = panel
        End Sub

        Public Property Value As T
            Get
                Return CType(GetValue(ValueProperty), T)
            End Get
            Set(value As T)
                SetValue(ValueProperty, value)
            End Set
        End Property

        Protected MustOverride Sub OnIncrement()
        Protected MustOverride Sub OnDecrement()
        Protected MustOverride Function CoerceToRange(value As T) As T
        Protected MustOverride Function ConvertTextToValue(text As String) As T
        Protected MustOverride Function ConvertValueToText(value As T) As String

        ''' <summary>Typed text that doesn't convert puts the current value back.</summary>
        Private Sub CommitText()
            Try
                Value = ConvertTextToValue(_text.Text)
            Catch ex As FormatException
            Catch ex As OverflowException
            End Try
            _text.Text = ConvertValueToText(Value)
        End Sub

        Private Shared Function OnCoerceValue(d As DependencyObject, value As Object) As Object
            Return DirectCast(d, UpDownBase(Of T)).CoerceToRange(CType(value, T))
        End Function

        Private Shared Sub OnValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim upDown = DirectCast(d, UpDownBase(Of T))
            upDown._text.Text = upDown.ConvertValueToText(CType(e.NewValue, T))
            upDown.OnValueChanged(New RoutedPropertyChangedEventArgs(Of Object)(e.OldValue, e.NewValue))
        End Sub

        Private Sub OnValueChanged(e As RoutedPropertyChangedEventArgs(Of Object))
            RaiseEvent ValueChanged(Me, e)
        End Sub
    End Class
End Namespace
