Imports garleDor.Data
Imports Xunit

Namespace Chart

    ''' <summary>
    ''' The back-test results chart (BackTestingStatus.LoadChart): the day's chart written to disk and
    ''' read back as DataApplication does (Save to text, LoadFromXMLPart; its chart folder is per
    ''' broker, and a broker can't load under Mono), converted to the test's default interval (Daily)
    ''' as LoadChartDataFromDiskAndConvertIfNeed does from a 1-minute file, kept between the run's
    ''' start and end, and copied into the chart.
    ''' </summary>
    Public Class BackTestChartTests

        <Fact>
        Public Sub ASavedChartLoadsBackWithItsBarsAndTheRunsDailyBarIsInTheChart()
            Dim start As New Date(2024, 3, 14, 9, 30, 0), [end] As New Date(2024, 3, 14, 16, 0, 0), file = IO.Path.GetTempFileName()
            Dim minutes As New HistoricalDataPointChain With {.Symbol = "MSFT", .Interval = HistQuoteDataBaseRequest.EnumBarInterval.Interval_1, .StartTime = start, .EndTime = [end]}
            minutes.AddRange({New HistoricalDataPoint(start, 10, 11, 9.5, 10.5, 100), New HistoricalDataPoint(start.AddMinutes(1), 10.5, 12, 10, 11.5, 200), New HistoricalDataPoint(start.AddMinutes(2), 11.5, 11.5, 9, 9.5, 300)})
            Dim loaded As New HistoricalDataPointChain
            Try
                minutes.SaveToFile(file)
                loaded.LoadFromFile(file)
            Finally
                IO.File.Delete(file)
            End Try
            Assert.Equal({10.5, 11.5, 9.5}, loaded.CloseValues)

            Dim chart As New HistoricalDataPointChain
            chart.AddRange(loaded.ConvertTo(HistQuoteDataBaseRequest.EnumBarInterval.Daily), start, [end])
            Dim day = Assert.Single(CType(chart.Copy, HistoricalDataPointChain).Data)
            Assert.Equal(start.Date, day.Date)
            Assert.Equal({10, 12, 9, 9.5}, {day.Open, day.High, day.Low, day.Close})
        End Sub

    End Class

End Namespace
