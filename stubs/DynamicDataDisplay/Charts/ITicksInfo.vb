' Stand-in for DynamicDataDisplay's ITicksInfo (not served): the ticks an axis labels.
Namespace Charts
    Public Interface ITicksInfo(Of T)
        ReadOnly Property Ticks As T()
    End Interface
End Namespace
