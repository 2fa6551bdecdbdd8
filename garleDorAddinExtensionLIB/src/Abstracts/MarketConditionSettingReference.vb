Namespace Abstracts

    <Serializable()> Public Class MarketConditionSettingReference
        Inherits BaseAbstract

    End Class

End Namespace
