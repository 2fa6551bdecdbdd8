' Stand-in for DynamicDataDisplay's MarkerPointsGraph (not served): has its marker draw each point
' of the data source, after setting the marker's mapped properties to that point's values.
Imports Microsoft.Research.DynamicDataDisplay.PointMarkers

Public Class MarkerPointsGraph
    Inherits PlotterElement

    Private _marker As PointMarker

    Public Property Marker As PointMarker
        Get
            Return _marker
        End Get
        Set(value As PointMarker)
            _marker = value
            Refresh()
        End Set
    End Property

    Protected Overrides Sub OnRender(dc As DrawingContext)
        MyBase.OnRender(dc)
        Dim transform = GetTransform()
        If transform Is Nothing OrElse DataSource Is Nothing OrElse Marker Is Nothing Then Return
        Marker.Transform = transform
        Dim points = DataSource.GetPoints()
        For i = 0 To points.Count - 1
            DataSource.ApplyMappings(Marker, i)
            Marker.Render(dc, transform.DataToScreen(points(i)))
        Next
    End Sub
End Class
