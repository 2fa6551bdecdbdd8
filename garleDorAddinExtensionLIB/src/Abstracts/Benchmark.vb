Namespace Abstracts

    <Serializable()> Public Class Benchmark
        Inherits BaseMonitoring

    End Class

End Namespace
