Namespace Abstracts

    <Serializable()> Public Class PriceTowerControl
        Inherits BaseAbstract

        Public Enum EnumPriceDisplayMode
            RobotOrderModel
        End Enum

    End Class

End Namespace
