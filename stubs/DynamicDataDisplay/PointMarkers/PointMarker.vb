' Part of the DynamicDataDisplay stand-in (not served): a marker that draws one point.
Namespace PointMarkers
    Public MustInherit Class PointMarker
        Inherits DependencyObject

        ''' <summary>The mapping of the graph drawing this marker, set before each Render.</summary>
        Public Property Transform As CoordinateTransform

        Public MustOverride Sub Render(dc As DrawingContext, screenPoint As Point)
    End Class
End Namespace
