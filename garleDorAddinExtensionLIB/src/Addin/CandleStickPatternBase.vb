Namespace Addin

    ''' <summary>
    ''' The base of a candlestick-pattern add-in: GetData(CandleStickPatternInput-derived) answers
    ''' with a CandleStickPatternOutput.
    ''' </summary>
    <Serializable()> Public MustInherit Class CandleStickPatternBase : Inherits AddinBase
    End Class

End Namespace
