' Stand-in for DynamicDataDisplay's Legend (not served). garleDor only removes legends from its
' plotters and draws its own; this one lists nothing.
Public Class Legend
    Inherits PlotterElement
End Class
