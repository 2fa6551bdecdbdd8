Namespace Abstracts
    ''' <summary>
    ''' Base of the robot settings (global, group, local): a stored object whose Clean resets what
    ''' the settings count while robots run. The base keeps no such counters, so its Clean has
    ''' nothing to reset; the global and group settings override it.
    ''' </summary>
    <Serializable()>
    Public Class RobotConfigurationSuperBase
        Inherits BaseAbstract

        Friend Overridable Sub Clean()
        End Sub
    End Class
End Namespace
