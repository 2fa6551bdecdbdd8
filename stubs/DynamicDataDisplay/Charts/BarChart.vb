' Stand-in for DynamicDataDisplay's BarChart (not served): a bar from 0 to each point, filled and
' outlined with the Fill and Stroke mapped to that point.
Namespace Charts
    Public Class BarChart
        Inherits PlotterElement

        Public Shared ReadOnly FillProperty As DependencyProperty = DependencyProperty.Register("Fill", GetType(Brush), GetType(BarChart), New PropertyMetadata(Brushes.SteelBlue))
        Public Shared ReadOnly StrokeProperty As DependencyProperty = DependencyProperty.Register("Stroke", GetType(Brush), GetType(BarChart), New PropertyMetadata(Brushes.White))

        Public Property Fill As Brush
            Get
                Return DirectCast(GetValue(FillProperty), Brush)
            End Get
            Set(value As Brush)
                SetValue(FillProperty, value)
            End Set
        End Property

        Public Property Stroke As Brush
            Get
                Return DirectCast(GetValue(StrokeProperty), Brush)
            End Get
            Set(value As Brush)
                SetValue(StrokeProperty, value)
            End Set
        End Property

        Protected Overrides Sub OnRender(dc As DrawingContext)
            MyBase.OnRender(dc)
            Dim transform = GetTransform()
            If transform Is Nothing OrElse DataSource Is Nothing Then Return
            Dim points = DataSource.GetPoints()
            If points.Count = 0 Then Return
            Dim barWidth = ActualWidth / points.Count * 0.8
            Dim zero = New Point(0, 0).DataToScreen(transform).Y
            For i = 0 To points.Count - 1
                DataSource.ApplyMappings(Me, i)
                Dim top = points(i).DataToScreen(transform)
                dc.DrawRectangle(Fill, If(Stroke Is Nothing, Nothing, New Pen(Stroke, 1)),
                                 New Rect(top.X - barWidth / 2, Math.Min(top.Y, zero), barWidth, Math.Abs(zero - top.Y)))
            Next
        End Sub
    End Class
End Namespace
