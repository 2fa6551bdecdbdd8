Namespace Addin

    ''' <summary>
    ''' The base of a chart-pattern add-in: GetData(input) answers with a ChartPatternOutput.
    ''' </summary>
    <Serializable()> Public MustInherit Class ChartPatternBase : Inherits AddinBase
    End Class

End Namespace
