Namespace Abstracts

    ''' <summary>A request for the expiration dates listed for an underlier's options.</summary>
    <Serializable()> Public Class OptionChainExpirationDateRequest
        Inherits Quote

        Public Overrides Function IsTheSame(e As BaseAbstract) As Boolean
            Dim r = TryCast(e, OptionChainExpirationDateRequest)
            Return r IsNot Nothing AndAlso CommonShared.StringEquals(r.symbol, symbol)
        End Function

    End Class

End Namespace
