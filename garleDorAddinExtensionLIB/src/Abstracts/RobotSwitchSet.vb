Namespace Abstracts

    ''' <summary>Copies of the robot orders cancelled since the last reconcile pass, kept until it has handled their robots.</summary>
    <Serializable()> Public Class RobotSwitchSet
        Inherits BaseAbstract

        Public Property RobotOrdersCancelled As New List(Of Order)

    End Class

End Namespace
