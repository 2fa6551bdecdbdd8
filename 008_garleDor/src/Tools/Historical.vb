Namespace Global.SylaTro.Financials
    ''' <summary>
    ''' End-of-day price history: the address of a symbol's daily bars between two dates, as a
    ''' comma-separated table whose first line is "Date,Open,High,Low,Close,Volume,Adj Close" and
    ''' whose rows run newest first (what DataProviderBaseExtension.ProcessCommonChartData reads).
    ''' </summary>
    Public NotInheritable Class Historical

        ''' <summary>The feed's host; the chart feed the intraday bars come from.</summary>
        Public Shared Property FeedHost As String = "http://www.chartfeed.example"

        ''' <summary>
        ''' Months are sent zero-based (a, d), days (b, e) and years (c, f) as they are; g=d asks for
        ''' daily bars. Start and end may come in either order.
        ''' </summary>
        Public Shared Function GetEODDataURL(symbol As String, startTime As Date, endTime As Date) As String
            Dim s = If(startTime <= endTime, startTime, endTime), e = If(startTime <= endTime, endTime, startTime)
            Return String.Format("{0}/table.csv?s={1}&a={2}&b={3}&c={4}&d={5}&e={6}&f={7}&g=d&ignore=.csv",
                                 FeedHost, Uri.EscapeDataString(symbol), s.Month - 1, s.Day, s.Year, e.Month - 1, e.Day, e.Year)
        End Function

    End Class
End Namespace
