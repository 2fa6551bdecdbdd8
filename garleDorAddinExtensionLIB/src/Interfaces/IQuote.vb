Namespace Interfaces

    ''' <summary>
    ''' A view that follows one quote and tells when it changes.
    ''' </summary>
    Public Interface IQuote
        Property Quote As Abstracts.Quote
        Event OnQuoteChanged(q As Abstracts.Quote)
    End Interface

End Namespace
