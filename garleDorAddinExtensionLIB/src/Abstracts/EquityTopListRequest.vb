Namespace Abstracts

    <Serializable()> Public Class EquityTopListRequest
        Inherits BaseAbstract

    End Class

End Namespace
