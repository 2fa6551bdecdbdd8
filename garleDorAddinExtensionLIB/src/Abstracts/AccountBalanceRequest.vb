Namespace Abstracts

    ''' <summary>A request to the broker for an account's balances.</summary>
    <Serializable()> Public Class AccountBalanceRequest
        Inherits SubscriptionObject

        Public Property Account As Account

        ''' <summary>
        ''' Derived from Account each time it is read, not stored. It follows whatever Account is
        ''' set to, and is Nothing while Account is unset.
        ''' </summary>
        Public ReadOnly Property accountID As String
            Get
                Return If(Account Is Nothing, Nothing, Account.accountID)
            End Get
        End Property

        Public ReadOnly Property BrokerID As String
            Get
                Return If(Account Is Nothing, Nothing, Account.BrokerID)
            End Get
        End Property

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Keeps a reference to the given account object. Later changes to that account show up in
        ''' accountID and BrokerID.
        ''' </summary>
        Public Sub New(Account As Account)
            Me.Account = Account
        End Sub

    End Class

End Namespace
