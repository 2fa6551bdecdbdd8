' Stand-in for DynamicDataDisplay's IPlotterElement (not served): what a ChartPlotter holds.
Public Interface IPlotterElement
    ReadOnly Property Plotter As ChartPlotter
    ReadOnly Property Uid As String
    ReadOnly Property DataContext As Object
    Sub OnPlotterAttached(plotter As ChartPlotter)
    Sub OnPlotterDetaching(plotter As ChartPlotter)
End Interface
