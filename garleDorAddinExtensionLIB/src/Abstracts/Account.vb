Namespace Abstracts

    ''' <summary>A trading account of a broker.</summary>
    <Serializable()> Public Class Account
        Inherits AccountBase

        Public Sub New()
        End Sub

        Public Sub New(accountID As String, BrokerID As String)
            Me.accountID = accountID
            Me.BrokerID = BrokerID
        End Sub

    End Class

End Namespace
