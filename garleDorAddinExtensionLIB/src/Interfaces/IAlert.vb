Namespace Interfaces

    ''' <summary>
    ''' An alert the program shows the user (a permission request): the ID of what raised it.
    ''' </summary>
    Public Interface IAlert
        Property AlertSourceID As String
    End Interface

End Namespace
