Namespace Provider

    ''' <summary>
    ''' A provider that serves top lists (gainers, losers ...): their keys and titles.
    ''' </summary>
    Public Interface ISupportEquityTopListEnumerations
        Function GetTopListEnumerations() As Dictionary(Of String, String)
    End Interface

End Namespace
