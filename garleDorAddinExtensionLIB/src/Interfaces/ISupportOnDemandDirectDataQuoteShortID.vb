Namespace Interfaces

    ''' <summary>
    ''' An on-demand provider input that serves a quote under a short id.
    ''' </summary>
    Public Interface ISupportOnDemandDirectDataQuoteShortID

        Function GetOnDemandDirectDataQuoteShortID() As String
        Function ExclusivelySupportsOnDemandDirectDataQuote() As Boolean
        ''' <summary>The quote symbol that stands for this input's request.</summary>
        Function GetQuoteSymbol() As String
        ''' <summary>Sets the input's request from such a quote symbol.</summary>
        Sub UpdateInputFromQuoteSymbol(QuoteSymbol As String)
    End Interface

End Namespace
