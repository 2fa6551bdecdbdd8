Namespace Provider

    ''' <summary>
    ''' A provider's answer whatever its data type: how the request ended and the data.
    ''' </summary>
    Public Interface IProviderDataResponse
        ReadOnly Property ResponseStatus As ProviderDataResponseStatus
        ReadOnly Property Data As Object
    End Interface

End Namespace
