' Part of the DynamicDataDisplay stand-in (not served): the base of the graphs a ChartPlotter
' holds. Each fills the plotter's plot area and draws its data through the plotter's viewport.
Imports Microsoft.Research.DynamicDataDisplay.DataSources

Public MustInherit Class PlotterElement
    Inherits Canvas
    Implements IPlotterElement

    Public Shared ReadOnly DataSourceProperty As DependencyProperty =
        DependencyProperty.Register("DataSource", GetType(IPointDataSource), GetType(PlotterElement), New PropertyMetadata(Nothing, Sub(d, e) DirectCast(d, PlotterElement).Refresh()))

    Public Property DataSource As IPointDataSource
        Get
            Return DirectCast(GetValue(DataSourceProperty), IPointDataSource)
        End Get
        Set(value As IPointDataSource)
            SetValue(DataSourceProperty, value)
        End Set
    End Property

    Public ReadOnly Property Plotter As ChartPlotter Implements IPlotterElement.Plotter

    Private ReadOnly Property PlotterUid As String Implements IPlotterElement.Uid
        Get
            Return Uid
        End Get
    End Property

    Private ReadOnly Property PlotterDataContext As Object Implements IPlotterElement.DataContext
        Get
            Return DataContext
        End Get
    End Property

    Public Overridable Sub OnPlotterAttached(plotter As ChartPlotter) Implements IPlotterElement.OnPlotterAttached
        _Plotter = plotter
        Refresh()
    End Sub

    Public Overridable Sub OnPlotterDetaching(plotter As ChartPlotter) Implements IPlotterElement.OnPlotterDetaching
        _Plotter = Nothing
    End Sub

    ''' <summary>The data-to-screen mapping of this element's area, or Nothing before it is laid out.</summary>
    Protected Function GetTransform() As CoordinateTransform
        If Plotter Is Nothing OrElse ActualWidth <= 0 OrElse ActualHeight <= 0 Then Return Nothing
        Return New CoordinateTransform(Plotter.Viewport.Visible, New Rect(0, 0, ActualWidth, ActualHeight))
    End Function

    ''' <summary>The bounds of the points of the data source, Rect.Empty without points.</summary>
    Friend Function GetDataBounds() As Rect
        Dim bounds = Rect.Empty
        If DataSource IsNot Nothing Then
            For Each p In DataSource.GetPoints()
                bounds.Union(p)
            Next
        End If
        Return bounds
    End Function

    ''' <summary>Redraws after the data, the viewport or the size changed.</summary>
    Friend Overridable Sub Refresh()
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnRenderSizeChanged(sizeInfo As SizeChangedInfo)
        MyBase.OnRenderSizeChanged(sizeInfo)
        Refresh()
    End Sub
End Class
