Imports garleDor.Data
Imports Xunit

' A chart request is made to fit before the provider builds its address (and when the chart's
' span changes), and a request the engine is done with no longer stands for data on its way.
Public Class ChartRequestTests
    <Fact>
    Public Sub IntervalAndSpanAreMadeToFitAndTheAutomaticTimesFollowTheSpan()
        Dim year As New HistQuoteDataBaseRequest With {.Interval = HistQuoteDataBaseRequest.EnumBarInterval.MiniTick_5, .Time_Span = HistQuoteDataBaseRequest.EnumBarTimeSpan.Year01}
        year.NormalizeIntervalAndTimeSpan()
        Assert.Equal(HistQuoteDataBaseRequest.EnumBarInterval.Daily_1, year.Interval)
        Assert.Equal(year.EndTime.Date.AddYears(-1), year.StartTime)

        Dim today As New HistQuoteDataBaseRequest With {.Interval = HistQuoteDataBaseRequest.EnumBarInterval.Daily_1, .Time_Span = HistQuoteDataBaseRequest.EnumBarTimeSpan.Today}
        today.NormalizeIntervalAndTimeSpan()
        Assert.Equal(HistQuoteDataBaseRequest.EnumBarInterval.MiniTick_5, today.Interval)
        Assert.Equal(today.EndTime.Date.AddHours(9.5), today.StartTime)

        Dim start As New Date(2026, 12, 14, 9, 30, 0), [end] As New Date(2026, 12, 14, 16, 0, 0)
        Dim custom As New HistQuoteDataBaseRequest With {.Interval = HistQuoteDataBaseRequest.EnumBarInterval.MiniTick_1, .Time_Span = HistQuoteDataBaseRequest.EnumBarTimeSpan.Custom_Day, .StartTime = start, .EndTime = [end]}
        custom.NormalizeIntervalAndTimeSpan()
        Assert.Equal(HistQuoteDataBaseRequest.EnumBarInterval.MiniTick_1, custom.Interval)
        Assert.Equal(start, custom.StartTime)
        Assert.Equal([end], custom.EndTime)
    End Sub

    <Fact>
    Public Sub ARequestExpiresOnceTheEngineIsDoneWithIt()
        Dim pending As New HistQuoteDataBaseRequest
        Assert.False(pending.IsExpired)
        pending.IgnoreRequest = True
        Assert.True(pending.IsExpired)
    End Sub

    ' The request pool (DataPoolManager.AddToRequest) keeps one request per chart: the chart's
    ' copies ask for the same bars, a copy made after the interval changed asks for other bars.
    <Fact>
    Public Sub RequestsOfTheSameChartAreOne()
        Dim chart As New HistoricalQuoteDataRequest With {.Symbol = "MSFT", .Interval = HistQuoteDataBaseRequest.EnumBarInterval.MiniTick_5}
        Dim first = CType(chart.Copy, HistQuoteDataBaseRequest)
        chart.Interval = HistQuoteDataBaseRequest.EnumBarInterval.MiniTick_15
        Dim second = CType(chart.Copy, HistQuoteDataBaseRequest)
        Assert.True(first.IsTheSame(New HistoricalDataPointChain(first)))
        Assert.False(first.IsTheSame(second))
    End Sub
End Class
