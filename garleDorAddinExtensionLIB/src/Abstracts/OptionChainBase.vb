Namespace Abstracts

    ''' <summary>The base of the option chain rows: which side of the chain (call, put or both).</summary>
    <Serializable()> Public Class OptionChainBase
        Inherits OptionChainSuperBase

        Public Enum EnumchainType
            [Call]
            Put
            Both
            none
            Option_Chain
            Call_ = [Call]
            Put_ = Put
            BOTH_CALLS_AND_PUTS = Both
            All = Both
        End Enum

        Public Property chainType As EnumchainType

    End Class

End Namespace
