Namespace Interfaces

    ''' <summary>
    ''' A data part that serves ticks.
    ''' </summary>
    Public Interface IRequestTicks
    End Interface

End Namespace
