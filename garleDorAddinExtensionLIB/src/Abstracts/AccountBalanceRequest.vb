Namespace Abstracts

    ''' <summary>A request to the broker for an account's balances.</summary>
    <Serializable()> Public Class AccountBalanceRequest
        Inherits BaseAbstract

        Public Property Account As Account

        Public Sub New()
        End Sub

        Public Sub New(Account As Account)
            Me.Account = Account
        End Sub

    End Class

End Namespace
