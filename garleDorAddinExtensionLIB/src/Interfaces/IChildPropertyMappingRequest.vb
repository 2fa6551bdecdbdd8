Namespace Interfaces

    ''' <summary>
    ''' Asks listeners to map a child property of an input (data form).
    ''' </summary>
    Public Interface IChildPropertyMappingRequest

        Event OnChildPropertyMappingRequest(e As Data.PropertyMappingReference)
    End Interface

End Namespace
