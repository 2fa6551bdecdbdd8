Namespace Abstracts

    <Serializable()> Public Class Message
        Inherits BaseAbstract

    End Class

End Namespace
