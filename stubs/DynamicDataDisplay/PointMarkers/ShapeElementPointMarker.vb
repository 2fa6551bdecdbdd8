' Stand-in for DynamicDataDisplay's ShapeElementPointMarker (not served): a marker that makes an
' element for each point, which ElementMarkerPointsGraph places.
Namespace PointMarkers
    Public MustInherit Class ShapeElementPointMarker
        Inherits DependencyObject

        Public MustOverride Function CreateMarker() As UIElement
        Public MustOverride Sub SetMarkerProperties(marker As UIElement)
        Public MustOverride Sub SetPosition(marker As UIElement, screenPoint As Point)
    End Class
End Namespace
