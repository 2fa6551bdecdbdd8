Namespace Interfaces

    ''' <summary>
    ''' Asks listeners whether a property mapping exists (data form).
    ''' </summary>
    Public Interface IRequestPropertyMappingReferenceValidateOfExistence

        Event OnRequestPropertyMappingReferenceValidateOfExistence(e As Data.PropertyMappingReference, ByRef Exist As Boolean)
    End Interface

End Namespace
