Namespace Abstracts

    <Serializable()> Public Class LogEvent
        Inherits BaseMonitoring

    End Class

End Namespace
