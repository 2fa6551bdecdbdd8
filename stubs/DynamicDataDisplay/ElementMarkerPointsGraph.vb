' Stand-in for DynamicDataDisplay's ElementMarkerPointsGraph (not served): places one element,
' made by its marker, at each point of the data source.
Imports Microsoft.Research.DynamicDataDisplay.PointMarkers

Public Class ElementMarkerPointsGraph
    Inherits PlotterElement

    Private _marker As ShapeElementPointMarker

    Public Property Marker As ShapeElementPointMarker
        Get
            Return _marker
        End Get
        Set(value As ShapeElementPointMarker)
            _marker = value
            Refresh()
        End Set
    End Property

    Friend Overrides Sub Refresh()
        Children.Clear()
        Dim transform = GetTransform()
        If transform Is Nothing OrElse DataSource Is Nothing OrElse Marker Is Nothing Then Return
        Dim points = DataSource.GetPoints()
        For i = 0 To points.Count - 1
            DataSource.ApplyMappings(Marker, i)
            Dim element = Marker.CreateMarker()
            Marker.SetMarkerProperties(element)
            Children.Add(element)
            Marker.SetPosition(element, transform.DataToScreen(points(i)))
        Next
    End Sub
End Class
