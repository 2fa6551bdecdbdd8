Namespace Interfaces

    ''' <summary>
    ''' An object that can stand as a quote.
    ''' </summary>
    Public Interface IConvertToQuote

        Function ConvertToQuote() As Abstracts.Quote
    End Interface

End Namespace
