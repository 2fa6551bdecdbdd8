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

        ''' <summary>Whether the broker leaves adjusted (non-standard) options out of the chain.</summary>
        Public Property skipAdjusted As Boolean

        ''' <summary>Whether the request asks for the strikes alone, not the full chain.</summary>
        Public Property RequiresStrikesOnly As Boolean

        ''' <summary>The expiration as the date that the brokers' requests send.</summary>
        Public Function ToExpirationDate() As DateTime
            Return GetExpiration()
        End Function

        ''' <summary>The side of the chain (chainType).</summary>
        Public Property OptionType As EnumchainType
            Get
                Return chainType
            End Get
            Set(value As EnumchainType)
                chainType = value
            End Set
        End Property

        ''' <summary>The side as a word (Call, Put, Both ...).</summary>
        Public Shared Function ChainTypeToString(e As EnumchainType) As String
            Return e.ToString.Replace("_", "")
        End Function

    End Class

End Namespace
