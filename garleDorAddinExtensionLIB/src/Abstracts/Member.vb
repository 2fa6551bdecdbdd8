Namespace Abstracts

    <Serializable()> Public Class Member
        Inherits BaseAbstract

    End Class

End Namespace
