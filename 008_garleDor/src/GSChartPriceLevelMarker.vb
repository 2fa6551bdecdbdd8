' Supplies chart point markers that each draw a price-level indicator stroked with one pen, placed
' with the indicator's top-left corner at the marker's screen point.
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Research.DynamicDataDisplay
Imports Microsoft.Research.DynamicDataDisplay.PointMarkers
Imports System.Windows.Media

Public NotInheritable Class GSChartPriceLevelMarker
    Inherits ShapeElementPointMarker

    Dim p As Pen
    Sub New(p As Pen)
        Me.p = p
    End Sub

    ''' <summary>
    ''' Does nothing, so each indicator keeps the stroke it received from the pen when CreateMarker
    ''' built it.
    ''' </summary>
    Public Overrides Sub SetMarkerProperties(ByVal marker As UIElement)
    End Sub
    Public Overrides Sub SetPosition(ByVal marker As UIElement, ByVal screenPoint As Point)
        Canvas.SetLeft(marker, screenPoint.X)
        Canvas.SetTop(marker, screenPoint.Y)
    End Sub
    Public Overrides Function CreateMarker() As UIElement
        Return New GSChartPriceLevelIndicator(p)
    End Function

End Class
