Namespace Abstracts

    <Serializable()> Public Class MarketConditionStatus
        Inherits BaseAbstract

    End Class

End Namespace
