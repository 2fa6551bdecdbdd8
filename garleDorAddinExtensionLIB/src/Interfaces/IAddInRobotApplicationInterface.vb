Namespace Interfaces

    ''' <summary>
    ''' The robot services of the running program; it declares no member.
    ''' </summary>
    Public Interface IAddInRobotApplicationInterface
    End Interface

End Namespace
