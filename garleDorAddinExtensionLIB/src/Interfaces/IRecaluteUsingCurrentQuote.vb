Namespace Interfaces

    ''' <summary>
    ''' An object that recalculates itself from a fresh quote.
    ''' </summary>
    Public Interface IRecaluteUsingCurrentQuote

        Sub RecaluteUsingCurrentQuote(q As Abstracts.Quote)
    End Interface

End Namespace
