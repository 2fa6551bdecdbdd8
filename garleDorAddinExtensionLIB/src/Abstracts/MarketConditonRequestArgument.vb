Namespace Abstracts

    <Serializable()> Public Class MarketConditonRequestArgument
        Inherits BaseAbstract

    End Class

End Namespace
