Namespace Interfaces

    ''' <summary>
    ''' An on-demand provider input that serves a quote under a short id.
    ''' </summary>
    Public Interface ISupportOnDemandDirectDataQuoteShortID

        Function GetOnDemandDirectDataQuoteShortID() As String
        Function ExclusivelySupportsOnDemandDirectDataQuote() As Boolean
    End Interface

End Namespace
