Namespace Abstracts

    <Serializable()> Public Class PriceTowerPricePoint
        Inherits BaseAbstract

    End Class

End Namespace
