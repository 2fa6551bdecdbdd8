Namespace Abstracts

    <Serializable()> Public Class OrderBaseSupersub
        Inherits BaseAbstract

        Public Enum EnumOrderOrigin
            Backtesting
            OrderTicket
            OrderEntryForm
            UI
            RobotOrderModel
        End Enum

        Public Enum EnumTrailByType
            NotSet
            Value
        End Enum

    End Class

End Namespace
