Namespace ION_DataProvider

    ''' <summary>
    ''' The average size of the candles of a chain: high to low (full size) or open to close (body).
    ''' </summary>
    Public NotInheritable Class AverageCandleSize

        Private Sub New()
        End Sub

        ''' <summary>The average size over the chain's candles; 0 for an empty chain.</summary>
        Public Shared Function GetAverageCandleSize(t As AverageCandleSizeInput.EnumCandleSizeType, e As Data.HistoricalDataPointChain) As Double
            If e Is Nothing OrElse e.Data Is Nothing OrElse e.Data.Count = 0 Then Return 0
            If t = AverageCandleSizeInput.EnumCandleSizeType.Candle_Body_Size Then Return e.Data.Average(Function(c) c.BodySize)
            Return e.Data.Average(Function(c) c.FullSize)
        End Function

    End Class

End Namespace
