' Stand-in for DynamicDataDisplay's CandleStickPointMarker (not served): draws a candle, the point
' being the close, with Open, High and Low set per point through the data source's mappings.
Namespace PointMarkers
    Public Class CandleStickPointMarker
        Inherits PointMarker

        Public Shared ReadOnly OpenProperty As DependencyProperty = DependencyProperty.Register("Open", GetType(Double), GetType(CandleStickPointMarker), New PropertyMetadata(0.0))
        Public Shared ReadOnly HighProperty As DependencyProperty = DependencyProperty.Register("High", GetType(Double), GetType(CandleStickPointMarker), New PropertyMetadata(0.0))
        Public Shared ReadOnly LowProperty As DependencyProperty = DependencyProperty.Register("Low", GetType(Double), GetType(CandleStickPointMarker), New PropertyMetadata(0.0))

        Public Property Open As Double
            Get
                Return CDbl(GetValue(OpenProperty))
            End Get
            Set(value As Double)
                SetValue(OpenProperty, value)
            End Set
        End Property

        Public Property High As Double
            Get
                Return CDbl(GetValue(HighProperty))
            End Get
            Set(value As Double)
                SetValue(HighProperty, value)
            End Set
        End Property

        Public Property Low As Double
            Get
                Return CDbl(GetValue(LowProperty))
            End Get
            Set(value As Double)
                SetValue(LowProperty, value)
            End Set
        End Property

        ''' <summary>Falling candles (close below open).</summary>
        Public Property BlackCandleStroke As Brush = Brushes.Red
        Public Property BlackCandleFill As Brush = Brushes.Black
        ''' <summary>Rising candles.</summary>
        Public Property WhiteCandleStroke As Brush = Brushes.Green
        Public Property WhiteCandleFill As Brush = Brushes.White
        Public Property CandelstickStrokeWidth As Double = 1
        Public Property CandelstickWidth As Double = 4

        Public Overrides Sub Render(dc As DrawingContext, screenPoint As Point)
            Dim x = screenPoint.X
            Dim yOf = Function(v As Double) New Point(0, v).DataToScreen(Transform).Y
            Dim falling = Open > screenPoint.ScreenToData(Transform).Y
            Dim pen As New Pen(If(falling, BlackCandleStroke, WhiteCandleStroke), CandelstickStrokeWidth)
            dc.DrawLine(pen, New Point(x, yOf(Low)), New Point(x, yOf(High)))
            Dim top = Math.Min(yOf(Open), screenPoint.Y)
            dc.DrawRectangle(If(falling, BlackCandleFill, WhiteCandleFill), pen,
                             New Rect(x - CandelstickWidth / 2, top, CandelstickWidth, Math.Abs(yOf(Open) - screenPoint.Y)))
        End Sub
    End Class
End Namespace
