Namespace Abstracts

    <Serializable()> Public Class StrategyOptimizer
        Inherits BaseAbstract

    End Class

End Namespace
