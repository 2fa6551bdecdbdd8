Namespace Abstracts

    ''' <summary>A request to the broker for the positions of an account; the provider engine retries it (PlacementAttempt) no earlier than ProcessAfter.</summary>
    <Serializable()> Public Class AccountPositionRequest
        Inherits AccountSuperBase

        Public Property PlacementAttempt As Integer
        Public Property ProcessAfter As DateTime
        Public Property IgnoreRequest As Boolean

        Public Sub New()
        End Sub

        Public Sub New(Account As Account)
            If Account Is Nothing Then Exit Sub
            accountID = Account.accountID
            BrokerID = Account.BrokerID
        End Sub

        Public Sub New(accountID As String, BrokerID As String)
            Me.accountID = accountID
            Me.BrokerID = BrokerID
        End Sub

        ''' <summary>Requests for the same account of the same broker are the same.</summary>
        Public Overrides Function IsTheSame(e As BaseAbstract) As Boolean
            Dim r = TryCast(e, AccountPositionRequest)
            Return r IsNot Nothing AndAlso CommonShared.StringEquals(r.accountID, accountID) AndAlso CommonShared.StringEquals(r.BrokerID, BrokerID)
        End Function

    End Class

End Namespace
