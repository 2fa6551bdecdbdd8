Namespace Abstracts

    ''' <summary>The root of the order types: where an order came from and how a trailing price moves (by value or by percent).</summary>
    <Serializable()> Public Class OrderBaseSupersub
        Inherits SubscriptionObject

        Public Enum EnumOrderOrigin
            Backtesting
            OrderTicket
            OrderEntryForm
            UI
            RobotOrderModel
            Button
            Final
            Robot
            User
        End Enum

        Public Enum EnumTrailByType
            NotSet
            Value
        End Enum

        Public Property TrailByType As EnumTrailByType

    End Class

End Namespace
