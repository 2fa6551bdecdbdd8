Namespace Abstracts

    <Serializable()> Public Class SystemStateReport
        Inherits BaseAbstract

    End Class

End Namespace
