Namespace Addin

    ''' <summary>
    ''' The base of a price-level add-in: GetData(PriceLevelInput-derived) answers with a PriceLevelOutput.
    ''' </summary>
    <Serializable()> Public MustInherit Class PriceLevelBase : Inherits AddinBase
    End Class

End Namespace
