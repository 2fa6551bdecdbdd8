Namespace Addin

    ''' <summary>
    ''' The input of a StrategyUtilityBase add-in (order managers, flow switches, utilities). A utility
    ''' works on its order context rather than on market data, so it is always safe to run.
    ''' </summary>
    <Serializable()> Public Class StrategyUtilityInput : Inherits InputBase

        Public Overrides Function IsSafeRequest() As Boolean
            Return True
        End Function

    End Class

End Namespace
