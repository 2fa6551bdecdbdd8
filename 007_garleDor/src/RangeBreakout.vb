''' <summary>
''' Produces buy and sell signals when a candle's close moves beyond a reference range built from
''' earlier candles. GetData fetches the price chain for the input and walks every candle in chain
''' order. For each candle it computes a cutoff a configured shift earlier, and only candles before
''' that cutoff can form the range. The selection method decides what the range is: the last few
''' candles, the extreme of all history, or the most recent swing or flat point. Swing and flat
''' points come from newest-first lists built once before the loop and handed to getHighFlatSpot and
''' getLowFlatSpot. All signals collect in one SignalOutput, which is put in date order and passed
''' to Process.
''' </summary>
<Serializable()>
Public NotInheritable Class RangeBreakout
    Inherits LocalSignalBase


    ''' <summary>
    ''' Builds a fresh descriptor on each read, marking the add-in as an indicator under a fixed
    ''' unique identifier.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo() As Addin.AddinClassInfo
        Get
            Return New Addin.AddinClassInfo With {
                .Title = "[i] Range Break Outs and Downs",
                .Description = "Signals buy or sell based on range ( high / low ) break outs or break downs",
                .UniqueGUID = "525ADEDF-9AC7-4D39-AE43-FEF47607C18A",
                .AddinType = Addin.AddinClassInfo.EnumAddinType.Indicator,
                .Released = New DateTime(2013, 7, 8),
                .QuickInfoURL = "http://www.garledor.example/datawarehouse/help/manual/05_working_with_garledor/_strategies/strategy_reference/signals/20_Range_Break_Outs_and_Downs.htm"
            }
        End Get
    End Property


    ''' <summary>
    ''' Returns every signal found across the chain, or only errors when the input is invalid. A
    ''' breakout gives a Buy priced at the candle's Low and a breakdown gives a Sell priced at its
    ''' High, both stamped with the candle's date. One candle can yield both a buy and a sell, and
    ''' with the combined selection method up to two of each.
    ''' </summary>
    Public Function GetData(ByVal e As RangeBreakoutInput) As Addin.SignalOutput

        Dim lcResult As New Addin.SignalOutput

        ' Copies the input's own errors. The fallback message means the caller sees at least one
        ' error even when validation failed without recording a reason.
        If Not e.IsValid Then
            lcResult.Errors.Clear()
            lcResult.Errors.Add(e.Errors)
            If Not lcResult.Errors.HasErrors Then lcResult.Errors.Add("Check input")
            Return lcResult
        End If

        Dim lcDPC As Data.HistoricalDataPointChain = e.garleDor.Data.OHLC(e)
        Dim lcCount As Integer = lcDPC.Data.Count

        ' When data exists but HasEnoughData rejects the count, neither branch runs and the result
        ' comes back with no data and no error.
        If lcCount <= 0 Then

            lcResult.Errors.Add("Data not ready!")

        ElseIf e.HasEnoughData(lcCount) Then

            Dim LastSelectionTime As New TimeSpan(0, 0, 0)
            ' The TimeSpan constructor takes hours, minutes and seconds, so the product is read as
            ' minutes. A shift of 2 with an interval of 15 gives 30 minutes, so the 10:30 candle
            ' may only use range candles up to 10:00.
            LastSelectionTime = New TimeSpan(0, e.Selection_Shift * e.Interval, 0)

            Dim LastRangeHigh As Decimal = 0
            Dim LastRangeLow As Decimal = 0

            Dim lcStartCount, lcEndCount, lcStepCount As Integer
            lcStartCount = 0
            lcEndCount = lcCount - 1
            lcStepCount = 1

            Dim hasHint As Boolean = e.RequestHint

            ' CHECK FOR PREVIOUS HIGHS LOWS CANDLES
            Dim previousCandle As Integer = 0

            ' Sentinel carried from candle to candle by the stateful filters below, and reused for
            ' lows. With non-negative prices, -1 makes the first candle differ from it.
            Dim previousHigh As Double = -1
            Dim lcMatch As Boolean
            Dim hasSignal As Boolean

            Dim topFlats, lowFlats, highs, lows As List(Of Data.HistoricalDataPoint)
            Dim previousCandleValue As Data.HistoricalDataPoint
            Dim nextCandleValue As Data.HistoricalDataPoint
            Dim isHighLow As Boolean
            Dim lastDefinedTime As Date
            Dim theCandle As List(Of Data.HistoricalDataPoint)

            If e.Selection_Method <> RangeBreakoutInput.EnumRangeBreakoutSelectionMethod.Previous_Candles Then

                ' get all highs
                topFlats = lcDPC.Data.Where(Function(o)
                                                ' Keeps a candle only when its High differs from the
                                                ' previous candle's, so a run of equal highs
                                                ' collapses to its first candle. Highs 5,5,6,6,4
                                                ' keep the first 5, the first 6 and the 4. This
                                                ' depends on ToList enumerating the sequence once,
                                                ' in order.
                                                lcMatch = Not (o.High = previousHigh)
                                                previousHigh = o.High
                                                Return lcMatch
                                            End Function).ToList
                topFlats = topFlats.Where(Function(o)
                                              ' The lambda still reads the deduplicated list,
                                              ' because topFlats is reassigned only after ToList
                                              ' finishes. The neighbours are the adjacent
                                              ' distinct-high entries, and Nothing stands in at
                                              ' either end for DataHelper.IsHigh.
                                              previousCandle = topFlats.IndexOf(o)
                                              previousCandleValue = If(previousCandle > 0, topFlats(previousCandle - 1), Nothing)
                                              nextCandleValue = If(previousCandle < topFlats.Count - 1, topFlats(previousCandle + 1), Nothing)
                                              isHighLow = DataHelper.IsHigh(previousCandleValue, o, nextCandleValue)
                                              Return isHighLow
                                          End Function).ToList

                ' Restores the sentinel so the low pass does not compare its first Low with the
                ' last High.
                previousHigh = -1
                previousCandle = 0
                ' get all lows
                lowFlats = lcDPC.Data.Where(Function(o)
                                                lcMatch = Not (o.Low = previousHigh)
                                                previousHigh = o.Low
                                                Return lcMatch
                                            End Function).ToList
                lowFlats = lowFlats.Where(Function(o)
                                              ' Same neighbour lookup as for highs, using
                                              ' DataHelper.IsLow on the deduplicated lows.
                                              previousCandle = lowFlats.IndexOf(o)
                                              previousCandleValue = If(previousCandle > 0, lowFlats(previousCandle - 1), Nothing)
                                              nextCandleValue = If(previousCandle < lowFlats.Count - 1, lowFlats(previousCandle + 1), Nothing)
                                              isHighLow = DataHelper.IsLow(previousCandleValue, o, nextCandleValue)
                                              Return isHighLow
                                          End Function).ToList

                highs = New List(Of Data.HistoricalDataPoint)
                lows = New List(Of Data.HistoricalDataPoint)

                If isFlatHighLow(e.Selection_Method) Then
                    ' get all high flat spots
                    highs = lcDPC.Data.Where(Function(o)
                                                 ' The inverse of the deduplication: keeps candles
                                                 ' whose High equals the value carried from the
                                                 ' candle before, which are the repeats inside a flat
                                                 ' run. Highs 5,5,6,6,4 keep the second 5 and the
                                                 ' second 6.
                                                 lcMatch = (o.High = previousHigh)
                                                 previousHigh = o.High
                                                 Return lcMatch
                                             End Function).ToList
                    ' get all low flat spots
                    lows = lcDPC.Data.Where(Function(o)
                                                lcMatch = (o.Low = previousHigh)
                                                previousHigh = o.Low
                                                Return lcMatch
                                            End Function).ToList

                    ' Newest first, so that after the helpers filter by the cutoff, Take(1) picks
                    ' the most recent qualifying point.
                    highs.Reverse()
                    lows.Reverse()

                End If

                ' Same newest-first order for the swing points.
                topFlats.Reverse()
                lowFlats.Reverse()

            End If

            ' CHECK FOR PREVIOUS HIGHS LOWS CANDLES
            previousCandleValue = New Data.HistoricalDataPoint
            ' One pass per candle in chain order. For Previous_Candles, a single scratch data
            ' point is overwritten on each pass to hold the window's range.
            For j As Integer = lcStartCount To lcEndCount Step lcStepCount

                previousCandle = j
                Dim dp As Data.HistoricalDataPoint = lcDPC.Data(j)

                ' Cutoff for this candle. Range candles must be at or before it, or strictly
                ' before it for swing and flat points.
                lastDefinedTime = dp.Date - LastSelectionTime

                ' Window example: interval 5, shift 1, window size 3. For the 10:30 candle the
                ' cutoff is 10:25, and in a date-ordered chain the window is the 10:25, 10:20 and
                ' 10:15 candles, newest first. The range is their highest High and lowest Low.
                If e.Selection_Method = RangeBreakoutInput.EnumRangeBreakoutSelectionMethod.Previous_Candles Then

                    ' THE CANDLE STICK WITHIN WINDOW RANGE 
                    theCandle = (From p In lcDPC.Data Where p.Date <= lastDefinedTime).Reverse.Take(e.Selection_Window_Size).ToList

                    ' No candle is old enough yet, as at the start of the chain. A High of 0 makes
                    ' the check below skip this candle, so the stale Low and Close left from the
                    ' previous pass are never read.
                    If theCandle.Count = 0 Then
                        previousCandleValue.High = 0
                    Else
                        previousCandleValue.High = theCandle.Max(Function(p) p.High)
                        previousCandleValue.Low = theCandle.Min(Function(p) p.Low)
                        ' The cross tests start from the close of the range's newest candle.
                        previousCandleValue.Close = theCandle.First().Close
                    End If

                Else
                    ' The other methods use the immediately preceding candle as the start of a
                    ' cross. The first candle has none and is skipped.
                    previousCandleValue = If(previousCandle > 0, lcDPC.Data(previousCandle - 1), Nothing)
                End If

                ' Skips the first candle for the other methods, and skips empty windows for
                ' Previous_Candles.
                If previousCandleValue IsNot Nothing AndAlso previousCandleValue.High <> 0 Then

                    Select Case e.Selection_Method

                        Case RangeBreakoutInput.EnumRangeBreakoutSelectionMethod.Previous_Candles

                            ' Break Out
                            If dp.Close > previousCandleValue.High Then

                                Select Case e.Breakout_Method

                                    Case RangeBreakoutInput.EnumBreakOutMethod.Cross_Above_or_Below_Range

                                        ' Passes the range as the previous point and its High as
                                        ' the level to DataHelper.CrossesAbove.
                                        hasSignal = DataHelper.CrossesAbove(previousCandleValue, dp, CDec(previousCandleValue.High))

                                    Case RangeBreakoutInput.EnumBreakOutMethod.Trading_Above_Or_Below_Range

                                        ' The enclosing test already requires Close above the
                                        ' range high, so under the trading method every candle
                                        ' that reaches here signals.
                                        hasSignal = previousCandleValue.High < dp.Close

                                End Select

                                If hasSignal Then
                                    ' Appended rather than inserted, so these signals are already
                                    ' in date order and skip the final sort.
                                    Dim outputItem As New Addin.SignalOutputItem(CDec(dp.Low), dp.Date, Addin.SignalOutputItem.EnumSignalType.Buy)
                                    lcResult.Data.Add(outputItem)
                                End If

                            End If

                            ' BREAK DOWN
                            If dp.Close < previousCandleValue.Low Then

                                ' Mirror of the breakout. Under the trading method every candle
                                ' reaching here signals, and the cross method asks
                                ' DataHelper.CrossesBelow about the range low.
                                Select Case e.Breakout_Method

                                    Case RangeBreakoutInput.EnumBreakOutMethod.Cross_Above_or_Below_Range

                                        hasSignal = DataHelper.CrossesBelow(previousCandleValue, dp, CDec(previousCandleValue.Low))

                                    Case RangeBreakoutInput.EnumBreakOutMethod.Trading_Above_Or_Below_Range

                                        hasSignal = previousCandleValue.Low > dp.Close

                                End Select

                                If hasSignal Then
                                    Dim outputItem As New Addin.SignalOutputItem(CDec(dp.High), dp.Date, Addin.SignalOutputItem.EnumSignalType.Sell)
                                    lcResult.Data.Add(outputItem)
                                End If

                            End If


                        ' The range is the extreme over every candle up to the cutoff, not a fixed
                        ' window. In a date-ordered chain that set only grows as the loop
                        ' advances, so the high can only rise and the low can only fall.
                        Case RangeBreakoutInput.EnumRangeBreakoutSelectionMethod.Intraday_Highs_Lows

                            ' all highs in the last sessions
                            theCandle = (From p In lcDPC.Data Where p.Date <= lastDefinedTime).ToList

                            Dim resDecimal As Decimal = 0
                            If theCandle.Count > 0 Then resDecimal = theCandle.Max(Function(p) p.High)
                            ' Also false when no candle is old enough, since the default stays 0.
                            ' Here previousCandleValue is the preceding chain candle, which is the
                            ' start point for the cross test.
                            If resDecimal > 0 Then
                                Select Case e.Breakout_Method

                                    Case RangeBreakoutInput.EnumBreakOutMethod.Cross_Above_or_Below_Range

                                        hasSignal = DataHelper.CrossesAbove(previousCandleValue, dp, resDecimal)

                                    Case RangeBreakoutInput.EnumBreakOutMethod.Trading_Above_Or_Below_Range

                                        hasSignal = CDbl(resDecimal) < dp.Close
                                End Select

                                If hasSignal Then
                                    Dim outputItem As New Addin.SignalOutputItem(CDec(dp.Low), dp.Date, Addin.SignalOutputItem.EnumSignalType.Buy)
                                    ' Inserted at the front; the date sort at the end restores
                                    ' order.
                                    lcResult.Data.Insert(0, outputItem)
                                End If
                            End If

                            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                            ' BREAK DOWN
                            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                            Dim resLowDecimal As Decimal = 0
                            If theCandle.Count > 0 Then resLowDecimal = theCandle.Min(Function(p) p.Low)

                            ' A zero minimum Low disables the breakdown test, just as an empty set
                            ' does.
                            If resLowDecimal > 0 Then
                                Select Case e.Breakout_Method

                                    Case RangeBreakoutInput.EnumBreakOutMethod.Cross_Above_or_Below_Range

                                        hasSignal = DataHelper.CrossesBelow(previousCandleValue, dp, resLowDecimal)

                                    Case RangeBreakoutInput.EnumBreakOutMethod.Trading_Above_Or_Below_Range

                                        hasSignal = CDbl(resLowDecimal) > dp.Close

                                End Select

                                If hasSignal Then
                                    Dim outputItem As New Addin.SignalOutputItem(CDec(dp.High), dp.Date, Addin.SignalOutputItem.EnumSignalType.Sell)
                                    lcResult.Data.Insert(0, outputItem)
                                End If
                            End If

                        ' Swing points (topFlats, lowFlats) and flat repeats (highs, lows) are
                        ' tested independently. With the combined method, one candle can get a
                        ' signal from each.
                        Case RangeBreakoutInput.EnumRangeBreakoutSelectionMethod.Highs_Lows,
                             RangeBreakoutInput.EnumRangeBreakoutSelectionMethod.Flat_Spots,
                             RangeBreakoutInput.EnumRangeBreakoutSelectionMethod.Highs_Lows_and_Flat_Spots

                            If isHighsLows(e.Selection_Method) Then
                                ' Highs / Lows
                                Call getHighFlatSpot(topFlats, lastDefinedTime, lcResult, dp, previousCandleValue, e)
                                Call getLowFlatSpot(lowFlats, lastDefinedTime, lcResult, dp, previousCandleValue, e)
                            End If

                            If isFlatHighLow(e.Selection_Method) Then

                                ' Breakouts Flat Spots
                                Call getHighFlatSpot(highs, lastDefinedTime, lcResult, dp, previousCandleValue, e)
                                Call getLowFlatSpot(lows, lastDefinedTime, lcResult, dp, previousCandleValue, e)

                            End If

                    End Select

                End If

                theCandle = Nothing

            Next

        End If

        If lcResult.Data.Count > 0 Then
            ' Only methods that insert at the front need sorting, because Previous_Candles items
            ' were appended in loop order.
            If e.Selection_Method <> RangeBreakoutInput.EnumRangeBreakoutSelectionMethod.Previous_Candles Then
                lcResult.Data = lcResult.Data.OrderBy(Function(p) p.Date).ToList
            End If
            ' The base-class Process runs only when at least one signal was found.
            Process(lcResult, e)
        End If

        Return lcResult

    End Function

    ''' <summary>
    ''' Tests one candle against the most recent high point dated strictly before the cutoff. The
    ''' list arrives newest first, so Take(1) picks that point, and with no such point nothing is
    ''' added. A hit inserts a Buy at the candle's Low into the shared result, which changes for the
    ''' caller because the object is passed by reference value.
    ''' </summary>
    Private Sub getHighFlatSpot(listOfFlats As List(Of Data.HistoricalDataPoint),
                                lastDefinedTime As Date,
                                ByVal lcResult As Addin.SignalOutput,
                                dp As Data.HistoricalDataPoint,
                                previousCandleValue As Data.HistoricalDataPoint,
                                e As RangeBreakoutInput)

        ' get all the spot flat points
        Dim highFlatList As List(Of Data.HistoricalDataPoint) = (From p In listOfFlats Where p.Date < lastDefinedTime).ToList
        Dim crossesHighFlat As Boolean

        highFlatList.Take(1).ToList.ForEach(
                               Sub(theFlat As Data.HistoricalDataPoint)

                                   '' call MAX
                                   Select Case e.Breakout_Method

                                       Case RangeBreakoutInput.EnumBreakOutMethod.Cross_Above_or_Below_Range

                                           ' Cross method: moving from the previous candle to the
                                           ' current one across the point's High.
                                           crossesHighFlat = DataHelper.CrossesAbove(previousCandleValue, dp, CDec(theFlat.High))

                                       Case RangeBreakoutInput.EnumBreakOutMethod.Trading_Above_Or_Below_Range

                                           ' Trading method: any close above the point's High
                                           ' counts, even if the previous candle was already above
                                           ' it.
                                           crossesHighFlat = theFlat.High < dp.Close

                                   End Select

                                   If crossesHighFlat Then
                                       Dim outputItem As New Addin.SignalOutputItem(CDec(dp.Low), dp.Date, Addin.SignalOutputItem.EnumSignalType.Buy)
                                       lcResult.Data.Insert(0, outputItem)
                                   End If

                               End Sub)

    End Sub

    ''' <summary>
    ''' Mirror of getHighFlatSpot for lows. It uses the most recent low point before the cutoff and
    ''' adds a Sell priced at the candle's High when the Close breaks under it.
    ''' </summary>
    Private Sub getLowFlatSpot(listOfFlats As List(Of Data.HistoricalDataPoint),
                               lastDefinedTime As Date,
                               ByVal lcResult As Addin.SignalOutput,
                               dp As Data.HistoricalDataPoint,
                               previousCandleValue As Data.HistoricalDataPoint,
                               e As RangeBreakoutInput)

        ' get all the spot flat points
        Dim lowFlatList As List(Of Data.HistoricalDataPoint) = (From p In listOfFlats Where p.Date < lastDefinedTime).ToList
        Dim crossesLowFlat As Boolean

        lowFlatList.Take(1).ToList.ForEach(
                               Sub(theFlat As Data.HistoricalDataPoint)

                                   ' call min
                                   Select Case e.Breakout_Method

                                       Case RangeBreakoutInput.EnumBreakOutMethod.Cross_Above_or_Below_Range

                                           crossesLowFlat = DataHelper.CrossesBelow(previousCandleValue, dp, CDec(theFlat.Low))

                                       Case RangeBreakoutInput.EnumBreakOutMethod.Trading_Above_Or_Below_Range

                                           crossesLowFlat = theFlat.Low > dp.Close

                                   End Select

                                   If crossesLowFlat Then
                                       Dim outputItem As New Addin.SignalOutputItem(CDec(dp.High), dp.Date, Addin.SignalOutputItem.EnumSignalType.Sell)
                                       lcResult.Data.Insert(0, outputItem)
                                   End If

                               End Sub)

    End Sub

    ''' <summary>
    ''' True for Flat_Spots and the combined method. It gates both building the flat-repeat lists
    ''' before the loop and testing them inside it.
    ''' </summary>
    Private Function isFlatHighLow(ByVal selectionMethod As RangeBreakoutInput.EnumRangeBreakoutSelectionMethod) As Boolean

        Select Case selectionMethod

            Case RangeBreakoutInput.EnumRangeBreakoutSelectionMethod.Flat_Spots,
                 RangeBreakoutInput.EnumRangeBreakoutSelectionMethod.Highs_Lows_and_Flat_Spots

                Return True

        End Select

        Return False

    End Function

    ''' <summary>
    ''' True for Highs_Lows and the combined method, the ones that test against swing points.
    ''' </summary>
    Private Function isHighsLows(ByVal selectionMethod As RangeBreakoutInput.EnumRangeBreakoutSelectionMethod) As Boolean

        Select Case selectionMethod

            Case RangeBreakoutInput.EnumRangeBreakoutSelectionMethod.Highs_Lows,
                 RangeBreakoutInput.EnumRangeBreakoutSelectionMethod.Highs_Lows_and_Flat_Spots

                Return True

        End Select

        Return False

    End Function

End Class
