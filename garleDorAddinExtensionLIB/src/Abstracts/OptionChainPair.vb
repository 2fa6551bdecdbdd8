Namespace Abstracts

    ''' <summary>The call and the put of one strike of an option chain.</summary>
    <Serializable()> Public Class OptionChainPair

        Public ReadOnly Property [Call] As OptionChain
        Public ReadOnly Property Put As OptionChain

        Public Sub New([Call] As OptionChain, Put As OptionChain)
            Me.Call = [Call]
            Me.Put = Put
        End Sub

    End Class

End Namespace
