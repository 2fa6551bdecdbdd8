Namespace Interfaces

    ''' <summary>
    ''' An input that measures over a window of candles: how many (Selection_Window_Size) and how
    ''' far back from the last candle the window ends (Selection_Shift).
    ''' </summary>
    Public Interface IHistoricalDataWindowSelection
        Property Selection_Window_Size As Integer
        Property Selection_Shift As Integer
    End Interface

End Namespace
