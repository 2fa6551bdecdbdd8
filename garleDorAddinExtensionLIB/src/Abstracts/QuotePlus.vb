Namespace Abstracts

    <Serializable()> Public Class QuotePlus
        Inherits Quote

    End Class

End Namespace
