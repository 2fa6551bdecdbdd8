' Stand-in for DynamicDataDisplay's DateTimeLabelProvider (not served): labels date ticks.
Namespace Charts.Axes
    Public Class DateTimeLabelProvider
        Inherits LabelProvider(Of Date)
    End Class
End Namespace
