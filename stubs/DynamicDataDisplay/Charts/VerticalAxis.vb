' Stand-in for DynamicDataDisplay's VerticalAxis (not served): the place of a plotter's value axis;
' it draws no ticks.
Namespace Charts
    Public Class VerticalAxis
        Inherits ContentControl
    End Class
End Namespace
