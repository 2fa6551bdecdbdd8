''' <summary>
''' DataForm's editor for a property marked FormCustomControl ValueBenchmark: a text box whose
''' text is the value; ValueBenchmarkChanged tells the form when the user has changed it.
''' </summary>
Public NotInheritable Class ValueBenchmarkControl
    Inherits UserControl

    Public Shared ReadOnly ValueBenchmarkProperty As DependencyProperty = DependencyProperty.Register("ValueBenchmark", GetType(Object), GetType(ValueBenchmarkControl), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    Public Event ValueBenchmarkChanged As EventHandler

    Private WithEvents ValueBox As New TextBox With {.MinWidth = 60}

    Public Sub New()
        Content = ValueBox
    End Sub

    Public Property ValueBenchmark As Object
        Get
            Return GetValue(ValueBenchmarkProperty)
        End Get
        Set(value As Object)
            SetValue(ValueBenchmarkProperty, value)
        End Set
    End Property

    ''' <summary>Shows the value the binding has put into ValueBenchmark.</summary>
    Public Sub UpdateFromDependancy()
        ValueBox.Text = If(ValueBenchmark Is Nothing, String.Empty, ValueBenchmark.ToString)
    End Sub

    Private Sub ValueBox_LostFocus(sender As Object, e As RoutedEventArgs) Handles ValueBox.LostFocus
        Dim text As String = If(ValueBenchmark Is Nothing, String.Empty, ValueBenchmark.ToString)
        If ValueBox.Text = text Then Return
        ValueBenchmark = ValueBox.Text
        RaiseEvent ValueBenchmarkChanged(Me, EventArgs.Empty)
    End Sub
End Class
