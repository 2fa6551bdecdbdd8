' Stand-in for DynamicDataDisplay's ToStringLabelProvider (not served): labels number ticks.
Namespace Charts.Axes
    Public Class ToStringLabelProvider
        Inherits LabelProvider(Of Double)
    End Class
End Namespace
