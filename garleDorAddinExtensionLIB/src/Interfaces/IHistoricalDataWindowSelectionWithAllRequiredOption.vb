Namespace Interfaces

    ''' <summary>
    ''' A window selection that can require every candle of the window.
    ''' </summary>
    Public Interface IHistoricalDataWindowSelectionWithAllRequiredOption
        Inherits IHistoricalDataWindowSelection

        Property Selection_Window_All_Candles_Required As Boolean
    End Interface

End Namespace
