Namespace Interfaces

    ''' <summary>
    ''' A window selection that can require every candle of the window.
    ''' </summary>
    Public Interface IHistoricalDataWindowSelectionWithAllRequiredOption

        Property Selection_Window_All_Candles_Required As Boolean
    End Interface

End Namespace
