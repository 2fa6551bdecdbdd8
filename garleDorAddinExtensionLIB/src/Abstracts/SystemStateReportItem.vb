Namespace Abstracts

    <Serializable()> Public Class SystemStateReportItem
        Inherits BaseAbstract

    End Class

End Namespace
