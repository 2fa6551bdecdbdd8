Namespace Abstracts

    <Serializable()> Public Class AccountListFilter
        Inherits BaseAbstract

    End Class

End Namespace
