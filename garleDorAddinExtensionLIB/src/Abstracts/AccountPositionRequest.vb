Namespace Abstracts

    <Serializable()> Public Class AccountPositionRequest
        Inherits BaseAbstract

    End Class

End Namespace
