Namespace Interfaces

    ''' <summary>
    ''' An alert view.
    ''' </summary>
    Public Interface IAlert
    End Interface

End Namespace
