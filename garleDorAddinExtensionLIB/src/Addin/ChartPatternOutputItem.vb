Namespace Addin

    ''' <summary>
    ''' One found chart pattern, ending on the candle EndPoint.
    ''' </summary>
    <Serializable()> Public Class ChartPatternOutputItem

        Public Sub New()
        End Sub

        Public Sub New(EndPoint As Data.HistoricalDataPoint)
            Me.EndPoint = EndPoint
        End Sub

        Public Property EndPoint As Data.HistoricalDataPoint
        Public Property Title As String

    End Class

End Namespace
