' Stand-in for DynamicDataDisplay's Viewport2D (not served): the data rectangle a plotter shows.
Public Class Viewport2D
    Private _visible As New DataRect(0, 0, 1, 1)

    Public ReadOnly Property Plotter As ChartPlotter

    Public Event PropertyChanged As EventHandler(Of ExtendedPropertyChangedEventArgs)

    Friend Sub New(plotter As ChartPlotter)
        Me.Plotter = plotter
    End Sub

    Public Property Visible As DataRect
        Get
            Return _visible
        End Get
        Set(value As DataRect)
            Dim old = _visible
            _visible = value
            Plotter.RefreshGraphs()
            RaiseEvent PropertyChanged(Me, New ExtendedPropertyChangedEventArgs(NameOf(Visible), old, value))
        End Set
    End Property

    ''' <summary>Shows all points of the plotter's graphs; an empty or flat extent keeps a size of 1.</summary>
    Public Sub FitToView()
        Dim bounds = Rect.Empty
        For Each graph In Plotter.Children.OfType(Of PlotterElement)()
            bounds.Union(graph.GetDataBounds())
        Next
        If bounds.IsEmpty Then
            Visible = New DataRect(0, 0, 1, 1)
        Else
            Visible = New DataRect(bounds.X, bounds.Y, If(bounds.Width > 0, bounds.Width, 1), If(bounds.Height > 0, bounds.Height, 1))
        End If
    End Sub
End Class
