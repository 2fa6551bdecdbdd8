Namespace Abstracts

    ''' <summary>A request for a top list (most active, gainers ...) named by its Key.</summary>
    <Serializable()> Public Class EquityTopListRequest
        Inherits SubscriptionObject

        Public Overrides Function IsTheSame(e As BaseAbstract) As Boolean
            Dim r = TryCast(e, EquityTopListRequest)
            Return r IsNot Nothing AndAlso CommonShared.StringEquals(r.Key, Key)
        End Function

    End Class

End Namespace
