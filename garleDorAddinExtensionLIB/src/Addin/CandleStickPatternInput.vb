Namespace Addin

    ''' <summary>
    ''' The input of a CandleStickPatternBase or ChartPatternBase add-in.
    ''' </summary>
    <Serializable()> Public Class CandleStickPatternInput : Inherits InputIndicatorBase
    End Class

End Namespace
