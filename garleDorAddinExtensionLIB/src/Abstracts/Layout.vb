Namespace Abstracts

    <Serializable()> Public Class Layout
        Inherits BaseAbstract

    End Class

End Namespace
