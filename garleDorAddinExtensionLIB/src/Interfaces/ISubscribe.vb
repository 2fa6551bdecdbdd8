Namespace Interfaces

    ''' <summary>
    ''' A view that receives quote notifications, known by its GUID.
    ''' </summary>
    Public Interface ISubscribe
        Property ItemGUID As String
    End Interface

End Namespace
