Imports garleDor.Data
Imports Xunit

Namespace Model

    Public Class CandleTests

        ''' <summary>
        ''' Builds a bar with a fixed volume of 100, so the volume of any combined bar in these
        ''' tests is a multiple of 100.
        ''' </summary>
        Private Shared Function Bar(d As Date, o As Double, h As Double, l As Double, c As Double) As HistoricalDataPoint
            Return New HistoricalDataPoint(d, o, h, l, c, 100)
        End Function

        <Fact>
        Public Sub CandleMeasuresAndPricePoints()
            ' The bar opens at 10, reaches 14, dips to 8 and closes at 12, so it is bullish
            ' because it closes above its open. Its body is 12−10=2, its full range is 14−8=6, its
            ' top tail is 14−12=2 and its bottom tail is 10−8=2.
            Dim b = Bar(#12/14/2026 9:30:00 AM#, 10, 14, 8, 12)
            Assert.True(b.IsBullish)
            Assert.Equal(2.0, b.BodySize)
            Assert.Equal(6.0, b.FullSize)
            Assert.Equal(2.0, b.TopTail)
            Assert.Equal(2.0, b.BottomTail)
            ' Body high is the larger of open and close, 12. Midpoint is (14+8)/2=11 and typical
            ' is (14+8+12)/3=34/3. The typical value is compared to 10 places because a third has
            ' no exact binary value.
            Assert.Equal(12.0, b.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.BodyHigh))
            Assert.Equal(11.0, b.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.MidPoint))
            Assert.Equal(34.0 / 3, b.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.Typical), 10)
            Assert.Equal(12.0, b.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.Close_Price))
            ' A point 25% up the full bar is 8 + 0.25×6 = 9.5.
            Assert.Equal(9.5, b.GetBarPercentage(HistoricalDataPoint.EnumCustomPercentagePricePointType.Full_Bar, 0.25D))
            ' The body is 2/6 ≈ 0.333 of the bar, so it is above 0.3 but not between 0.01 and 0.3.
            Assert.True(b.HasBodyPercentage(0.3D, garleDor.Abstracts.CommonShared.EnumOperatorTypes.Greater_Than))
            Assert.False(b.HasBodyPercentage(0.01D, 0.3D, garleDor.Abstracts.CommonShared.EnumOperatorTypes.Between))
        End Sub

        <Fact>
        Public Sub TrueRangeReachesBackToThePreviousClose()
            ' The previous close of 20 lies above the whole 8–14 range of the next bar, so a range
            ' that reaches back to that close differs from the bar's own range.
            Dim prev = Bar(#12/11/2026#, 20, 21, 19, 20)
            Dim gapDown = Bar(#12/14/2026#, 12, 14, 8, 12)
            ' StandardATR takes the widest of high−low 6, |14−20|=6 and |8−20|=12, which gives 12.
            ' ClosingPrice is the close-to-close move |12−20|=8, and Peaks gives the bar's own 6.
            Assert.Equal(12.0, gapDown.GetTrueRange(prev, HistoricalDataPoint.EnumTrueRangeType.StandardATR))
            Assert.Equal(6.0, gapDown.GetTrueRange(prev, HistoricalDataPoint.EnumTrueRangeType.Peaks))
            Assert.Equal(8.0, gapDown.GetTrueRange(prev, HistoricalDataPoint.EnumTrueRangeType.ClosingPrice))
            ' With no previous bar, the test expects the bar's own high−low, 6.
            Assert.Equal(6.0, gapDown.GetTrueRange(Nothing, HistoricalDataPoint.EnumTrueRangeType.Standard))
        End Sub

        <Fact>
        Public Sub TheChainGivesValueArraysSnapPointsAndOneCombinedBar()
            Dim c As New HistoricalDataPointChain With {.Interval = HistQuoteDataBaseRequest.EnumBarInterval.MiniTick_5}
            c.Data.Add(Bar(#12/14/2026 9:30:00 AM#, 10, 12, 9, 11))
            c.Data.Add(Bar(#12/14/2026 9:35:00 AM#, 11, 13, 10, 12))
            Assert.True(c.IsDataReady)
            Assert.Equal({11.0, 12.0}, c.CloseValues)
            ' Typical_Weighted counts the close twice: (12+9+2×11)/4 = 10.75 and (13+10+2×12)/4 =
            ' 11.75.
            Assert.Equal({10.75, 11.75}, c.GetPriceValues(HistoricalDataPointChain.EmumValueType.Typical_Weighted))
            ' A time between bars snaps back to the start of the bar that holds it at the chain's
            ' interval, so 9:38 lands on the 9:35 bar.
            Assert.Equal(#12/14/2026 9:35:00 AM#, c.GetSnapPoint(#12/14/2026 9:38:00 AM#))
            Assert.Equal(TimeSpan.FromSeconds(15).Ticks, HistoricalDataPointChain.IntervalToTicks(HistQuoteDataBaseRequest.EnumBarInterval.Seconds_15))
            Assert.Equal(TimeSpan.FromDays(1).Ticks, HistoricalDataPointChain.IntervalToTicks(HistQuoteDataBaseRequest.EnumBarInterval.Daily))
            ' Combining both bars keeps the first open (10), the highest high (13), the lowest low
            ' (9) and the last close (12), and it sums the volumes 100+100.
            Dim one = c.CompressToSingleDataPoint
            Assert.Equal({10.0, 13.0, 9.0, 12.0}, {one.Open, one.High, one.Low, one.Close})
            Assert.Equal(200L, one.Volume)
            c.Data.Add(Bar(#12/14/2026 9:45:00 AM#, 12, 12.5, 11, 11.5))
            ' At fifteen minutes the 9:30 and 9:35 bars merge into one 9:30 bar with high 13, and
            ' the 9:45 bar stays alone with high 12.5.
            Dim quarter = c.ConvertTo(HistQuoteDataBaseRequest.EnumBarInterval.FifteenMinutes)
            Assert.Equal({#12/14/2026 9:30:00 AM#, #12/14/2026 9:45:00 AM#}, quarter.Data.Select(Function(d) d.Date).ToArray)
            Assert.Equal({13.0, 12.5}, quarter.HighValues)
        End Sub

        <Fact>
        Public Sub StreamingQuotesGrowTheBarsAndTheCopyKeepsThem()
            Dim c As New HistoricalDataPointChain With {.Interval = HistQuoteDataBaseRequest.EnumBarInterval.MiniTick_5, .AppendsQuoteData = True}
            c.Quote.symbol = "ABC"
            c.Data.Add(Bar(#12/14/2026 9:30:00 AM#, 10, 12, 9, 11))
            c.Data.Add(Bar(#12/14/2026 9:35:00 AM#, 11, 13, 10, 12))
            Dim q As New garleDor.Abstracts.Quote("ABC") With {.lastTrade = 14, .DateTime = #12/14/2026 9:37:00 AM#}
            ' Only a quote for the chain's own symbol may be appended.
            Assert.True(c.CanAppend(q))
            Assert.False(c.CanAppend(New garleDor.Abstracts.Quote("XYZ") With {.lastTrade = 14}))
            Dim seen As New List(Of String)
            AddHandler c.AfterQuoteUpdated, Sub(x) seen.Add("updated")
            AddHandler c.AfterQuoteAppended, Sub(x) seen.Add("appended")
            AddHandler c.UpdateComplete, Sub() seen.Add("complete")
            ' The 9:37 trade at 14 falls inside the 9:35 bar and raises that bar's high, which
            ' raises the update event. The 9:41 trade at 9.5 lies past it, so a new bar snapped to
            ' 9:40 is appended with high and low 9.5.
            c.Append(q)
            q.lastTrade = 9.5D : q.DateTime = #12/14/2026 9:41:00 AM#
            c.Append(q)
            ' Updating from an empty chain raises UpdateComplete after the two quote events.
            c.Update(New HistoricalDataPointChain)
            Assert.Equal({"updated", "appended", "complete"}, seen)
            Assert.Equal({12.0, 14.0, 9.5}, c.HighValues)
            Assert.Equal({9.0, 10.0, 9.5}, c.LowValues)
            Assert.Equal(#12/14/2026 9:40:00 AM#, c.Data.Last.Date)
            ' The binary copy is separate, so truncating it leaves the original's three bars
            ' untouched.
            Dim copy = CType(c.CopyUsingBinary, HistoricalDataPointChain)
            copy.Truncate(2)
            Assert.Equal(1, copy.Data.Count)
            Assert.Equal(3, c.Data.Count)
            ' A repeated 9:35 bar whose high 0.5 is below its low 2 makes the chain unhealthy.
            ' After the integrity check the chain is healthy again, and the second bar still has
            ' the high of 14 raised by the quote.
            c.Data.Add(Bar(#12/14/2026 9:35:00 AM#, 1, 0.5, 2, 1))
            Assert.False(c.IsHealthy)
            c.ApplyDataIntegrityCheck()
            Assert.True(c.IsHealthy)
            Assert.Equal(14.0, c.Data(1).High)
        End Sub

    End Class

End Namespace
