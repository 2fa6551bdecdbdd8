Namespace Data
    ''' <summary>
    ''' A bar-history request to the chart feed (DataProviderBaseExtension.GetBarHistoryBaseURL):
    ''' the symbol, the bar interval in minutes, the kind of history, the time range and the
    ''' feed's timeout.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class DataFeedArgument

        ''' <summary>The feed's kinds of bar history; the URL carries the number.</summary>
        Public Enum ATBarHistoryType
            BarHistoryIntraday = 0
        End Enum

        Public Property Symbol As String
        Public Property IntradayMinutes As Integer
        Public Property BarHistoryType As ATBarHistoryType
        Public Property StartTime As Date
        Public Property Endtime As Date
        Public Property TimeOutInSecs As Integer
    End Class
End Namespace
