Namespace Abstracts

    <Serializable()> Public Class AccountGroup
        Inherits BaseAbstract

    End Class

End Namespace
