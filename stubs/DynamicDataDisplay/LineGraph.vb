' Stand-in for DynamicDataDisplay's LineGraph (not served): joins the points of its data source.
Public Class LineGraph
    Inherits PlotterElement

    Private Shared ReadOnly DefaultLinePen As Pen = CreatePen()

    Private Shared Function CreatePen() As Pen
        Dim pen As New Pen(Brushes.SteelBlue, 1)
        pen.Freeze()
        Return pen
    End Function

    Private _linePen As Pen = DefaultLinePen

    ''' <summary>The pen the line is drawn with.</summary>
    Public Property LinePen As Pen
        Get
            Return _linePen
        End Get
        Set(value As Pen)
            _linePen = value
            Refresh()
        End Set
    End Property

    Protected Overrides Sub OnRender(dc As DrawingContext)
        MyBase.OnRender(dc)
        Dim transform = GetTransform()
        If transform Is Nothing OrElse DataSource Is Nothing Then Return
        Dim points = DataSource.GetPoints().Select(AddressOf transform.DataToScreen).ToList()
        For i = 1 To points.Count - 1
            dc.DrawLine(_linePen, points(i - 1), points(i))
        Next
    End Sub
End Class
