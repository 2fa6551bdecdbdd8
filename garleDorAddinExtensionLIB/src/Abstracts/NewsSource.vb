Namespace Abstracts

    <Serializable()> Public Class NewsSource
        Inherits BaseAbstract

    End Class

End Namespace
