Namespace Abstracts

    ''' <summary>A request for the option chain of an underlier (optionUnderlier) for one expiration and side (OptionType); with RequiresStrikesOnly just the strikes.</summary>
    <Serializable()> Public Class OptionChainRequest
        Inherits Quote

        Public Property RequiresStrikesOnly As Boolean

        ''' <summary>Requests for the same underlier, expiration and side are the same.</summary>
        Public Overrides Function IsTheSame(e As BaseAbstract) As Boolean
            Dim r = TryCast(e, OptionChainRequest)
            Return r IsNot Nothing AndAlso CommonShared.StringEquals(r.optionUnderlier, optionUnderlier) AndAlso r.GetExpiration = GetExpiration() AndAlso r.OptionType = OptionType
        End Function

    End Class

End Namespace
