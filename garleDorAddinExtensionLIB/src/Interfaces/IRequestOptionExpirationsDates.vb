Namespace Interfaces

    ''' <summary>
    ''' A data part that serves option expiration dates.
    ''' </summary>
    Public Interface IRequestOptionExpirationsDates
    End Interface

End Namespace
