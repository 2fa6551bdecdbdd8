' Stand-in for DynamicDataDisplay's CursorCoordinateGraph (not served): shows the data coordinates
' under the mouse, each turned into text by its mapping.
Namespace Charts.Navigation
    Public Class CursorCoordinateGraph
        Inherits PlotterElement

        Private ReadOnly _label As New TextBlock

        Public Property XTextMapping As Func(Of Double, String) = Function(x) x.ToString()
        Public Property YTextMapping As Func(Of Double, String) = Function(y) y.ToString()

        Public Sub New()
            IsHitTestVisible = False
            ' Only a text label is shown; DynamicDataDisplay's CursorCoordinateGraph also draws
            ' horizontal and vertical lines through the cursor.
            Children.Add(_label)
        End Sub

        Public Overrides Sub OnPlotterAttached(plotter As ChartPlotter)
            MyBase.OnPlotterAttached(plotter)
            AddHandler plotter.MouseMove, AddressOf OnPlotterMouseMove
        End Sub

        Public Overrides Sub OnPlotterDetaching(plotter As ChartPlotter)
            RemoveHandler plotter.MouseMove, AddressOf OnPlotterMouseMove
            MyBase.OnPlotterDetaching(plotter)
        End Sub

        Private Sub OnPlotterMouseMove(sender As Object, e As Input.MouseEventArgs)
            Dim transform = GetTransform()
            If transform Is Nothing Then Return
            Dim screen = e.GetPosition(Me)
            Dim data = screen.ScreenToData(transform)
            _label.Text = XTextMapping(data.X) & ", " & YTextMapping(data.Y)
            SetLeft(_label, screen.X + 8)
            SetTop(_label, screen.Y + 8)
        End Sub
    End Class
End Namespace
