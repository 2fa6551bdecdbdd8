Namespace Addin

    ''' <summary>
    ''' One found candlestick pattern, ending on the candle EndPoint.
    ''' </summary>
    <Serializable()> Public Class CandleStickPatternOutputItem

        Public Sub New()
        End Sub

        Public Sub New(EndPoint As Data.HistoricalDataPoint)
            Me.EndPoint = EndPoint
        End Sub

        Public Property EndPoint As Data.HistoricalDataPoint
        Public Property Title As String
        Public Property SignalType As SignalOutputItem.EnumSignalType

    End Class

End Namespace
