Namespace Abstracts

    <Serializable()> Public Class OrderListRequest
        Inherits BaseAbstract

    End Class

End Namespace
