Namespace Abstracts

    ''' <summary>A request for the option chain of an underlier (symbol) for one expiration and side (OptionType); with RequiresStrikesOnly just the strikes.</summary>
    <Serializable()> Public Class OptionChainRequest
        Inherits OptionChainBase

        ''' <summary>The underlier whose chain is asked for (symbol).</summary>
        Public ReadOnly Property optionUnderlier As String
            Get
                Return symbol
            End Get
        End Property

        ''' <summary>Requests for the same underlier, expiration and side are the same.</summary>
        Public Overrides Function IsTheSame(e As BaseAbstract) As Boolean
            Dim r = TryCast(e, OptionChainRequest)
            Return r IsNot Nothing AndAlso CommonShared.StringEquals(r.optionUnderlier, optionUnderlier) AndAlso r.GetExpiration = GetExpiration() AndAlso r.OptionType = OptionType
        End Function

    End Class

End Namespace
