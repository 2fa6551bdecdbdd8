Namespace Addin

    ''' <summary>
    ''' The base of a utility add-in (order managers, flow switches): GetData(StrategyUtilityInput-derived)
    ''' answers with a StrategyUtilityOutput. garleDor is its connection to the program.
    ''' </summary>
    <Serializable()> Public MustInherit Class StrategyUtilityBase : Inherits AddinBase

        Public Property garleDor As AddInConnection
            Get
                Return AddinConnection
            End Get
            Set(value As AddInConnection)
                AddinConnection = value
            End Set
        End Property

    End Class

End Namespace
