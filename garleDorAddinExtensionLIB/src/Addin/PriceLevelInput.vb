Namespace Addin

    ''' <summary>
    ''' The input of a PriceLevelBase add-in (price levels drawn on a chart).
    ''' </summary>
    <Serializable()> Public Class PriceLevelInput : Inherits InputIndicatorBase
    End Class

End Namespace
