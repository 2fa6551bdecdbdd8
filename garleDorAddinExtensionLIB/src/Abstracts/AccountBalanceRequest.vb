Namespace Abstracts

    <Serializable()> Public Class AccountBalanceRequest
        Inherits BaseAbstract

    End Class

End Namespace
