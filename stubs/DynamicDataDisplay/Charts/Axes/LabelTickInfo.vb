' Stand-in for DynamicDataDisplay's LabelTickInfo (not served): one tick to label.
Namespace Charts.Axes
    Public Class LabelTickInfo(Of T)
        Public Property Tick As T
        Public Property Index As Integer
    End Class
End Namespace
