Namespace Abstracts

    ''' <summary>The root of the account types: the account number and the broker (provider) that holds it.</summary>
    <Serializable()> Public Class AccountSuperBase
        Inherits SubscriptionObject

        Public Enum EnumTradingContextType
            AccountGroup
            Practice
        End Enum

        Public Property accountID As String
        Public Property BrokerID As String
        Public Property TradingContextType As EnumTradingContextType

    End Class

End Namespace
