Namespace Abstracts

    ''' <summary>What switching robots on or off did: whether the robots' open orders were cancelled.</summary>
    <Serializable()> Public Class RobotSwitchSet
        Inherits BaseAbstract

        Public Property RobotOrdersCancelled As Boolean

    End Class

End Namespace
