Namespace Abstracts

    <Serializable()> Public Class AccountBalance
        Inherits BaseAbstract

    End Class

End Namespace
