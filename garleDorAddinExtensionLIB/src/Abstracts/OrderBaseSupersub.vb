Namespace Abstracts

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

    End Class

End Namespace
