Namespace Abstracts

    <Serializable()> Public Class LimitOrderBook
        Inherits BaseAbstract

    End Class

End Namespace
