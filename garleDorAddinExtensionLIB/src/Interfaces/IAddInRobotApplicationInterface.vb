Namespace Interfaces

    ''' <summary>
    ''' The robot services of the running program. Nothing calls a member of it yet.
    ''' </summary>
    Public Interface IAddInRobotApplicationInterface
    End Interface

End Namespace
