Namespace Abstracts

    <Serializable()> Public Class OptimizationSetting
        Inherits BaseAbstract

    End Class

End Namespace
