Namespace Abstracts

    <Serializable()> Public Class RobotProcessingResponse
        Inherits BaseAbstract

    End Class

End Namespace
