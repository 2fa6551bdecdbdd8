Namespace Abstracts

    <Serializable()> Public Class ClipBoard
        Inherits BaseAbstract

    End Class

End Namespace
