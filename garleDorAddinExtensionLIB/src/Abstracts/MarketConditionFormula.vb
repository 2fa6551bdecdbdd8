Namespace Abstracts

    <Serializable()> Public Class MarketConditionFormula
        Inherits BaseAbstract

    End Class

End Namespace
