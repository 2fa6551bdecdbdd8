Namespace Abstracts

    <Serializable()> Public Class RobotSwitchSet
        Inherits BaseAbstract

    End Class

End Namespace
