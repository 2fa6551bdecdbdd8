' Turns the entry price, time and symbol of the order tied to this signal into buy or sell
' signals. GetData finds those entry values, caches them in the session, and then picks one of
' three comparisons from e.When. Quote modes compare the live quote with the entry price. Candle
' modes look at the newest candle, and time modes compare a candle-count time of day with the
' execution time of day. The first DoCalculations overload judges the price modes and the second
' judges the time modes, and both convert a true comparison into the direction chosen in
' GenerateSignals.
Imports garleDor.Data

<System.Serializable()>
Public NotInheritable Class AboveBelowExecutedOrder
    Inherits LocalSignalBase

    Public Overrides ReadOnly Property AddinInfo() As Addin.AddinClassInfo
        Get
            Return New Addin.AddinClassInfo With {.Title = "[i] Above Below Executed Order Price", .Description = "Signals buy or sell when comparing current price to order executed price.", .UniqueGUID = "CF826DF3-F75E-493A-A5BE-AA8C9706B6D3", .AddinType = Addin.AddinClassInfo.EnumAddinType.Signals, .QuickInfoURL = "http://www.vendor.example/Help/Manual/Strategy_Reference/Signals/20_Above_Below_Executed_Order.htm", .Version = 2}
        End Get
    End Property

    ''' <summary>
    ''' Returns only the input errors when validation fails. Otherwise it always runs Process on the
    ''' results, even when no signal was added.
    ''' </summary>
    Public Function GetData(ByVal e As AboveBelowExecutedOrderInput) As Addin.SignalOutput

        Dim Results As New Addin.SignalOutput

        ' Copies the input's own errors. If none were recorded, it adds a generic message so the
        ' caller still sees why nothing was produced.
        If Not e.IsValid Then
            Results.Errors.Clear()
            Results.Errors.Add(e.Errors)
            If Not Results.Errors.HasErrors Then Results.Errors.Add("Check input")
            Return Results
        End If

        Dim ResultBullBearBehavior As DataHelper.BullBearBehavior3Options

        ' A cached price of 0 means the entry has not been found yet. The time default of Now and
        ' the symbol default of Nothing only apply until the lookup below succeeds.
        Dim ExecutedValue As Single = e.Session("EntryExecutedPrice", 0)
        Dim ExecutedTime As Date = e.Session("EntryExecutedTime", Now)
        Dim EntrySymbol As String = e.Session("EntrySymbol", Nothing)

        If ExecutedValue = 0 Then

            ' The order info is preferred when it already carries a positive executed price, and
            ' the order itself is fetched only as a fallback.
            If e.AssociatedOrderInfo.EntryExecutedPrice > 0 Then
                ExecutedValue = e.AssociatedOrderInfo.EntryExecutedPrice
                ExecutedTime = e.AssociatedOrderInfo.EntryExecutedTime
                EntrySymbol = e.AssociatedOrderInfo.AssociatedOrder.symbol
            Else
                ' Order info without an executed price falls back to fetching the order itself.
                Dim Order As Abstracts.Order = e.garleDor.Order.GetAssociatedOrder(e.AssociatedOrderInfo)
                If Order IsNot Nothing Then
                    ExecutedValue = Order.ResponseExecutedPrice
                    ExecutedTime = Order.ResponseExecutedTime
                    EntrySymbol = Order.symbol
                End If
            End If

            ' Whatever was found is written back, even 0. A zero price therefore leaves the cache
            ' unresolved and the lookup repeats on the next call.
            e.Session("EntryExecutedPrice") = ExecutedValue
            e.Session("EntryExecutedTime") = ExecutedTime
            e.Session("EntrySymbol") = EntrySymbol

        End If

        Select Case e.When

            Case AboveBelowExecutedOrderInput.EnumWHereAboveBelowType.Above_Executed_Price_Using_Quotes_Only, AboveBelowExecutedOrderInput.EnumWHereAboveBelowType.Below_Executed_Price_Using_Quotes_Only

                ' With no executed price there is no signal and no error. The order simply has not
                ' filled yet.
                If ExecutedValue > 0 Then
                    ' Points the input at the order's symbol, so the quote or candles come from
                    ' the instrument that was actually traded and not from the configured one.
                    e.Symbol = EntrySymbol
                    Dim Qu As Abstracts.Quote = e.garleDor.Data.Quote(e.Symbol)
                    If Qu.IsDataReady Then
                        Select Case DoCalculations(ExecutedValue, Nothing, e, Nothing, Qu)
                            Case DataHelper.BullBearBehavior3Options.Bullish
                                ' Quote signals are priced at the entry price and stamped with the
                                ' local clock, not with a candle time.
                                Results.Data.Add(New Addin.SignalOutputItem(ExecutedValue, Now, Addin.SignalOutputItem.EnumSignalType.Buy))
                            Case DataHelper.BullBearBehavior3Options.Bearish
                                Results.Data.Add(New Addin.SignalOutputItem(ExecutedValue, Now, Addin.SignalOutputItem.EnumSignalType.Sell))
                        End Select
                    Else
                        Results.Errors.Add("Quote Data not ready")
                    End If
                End If

            Case AboveBelowExecutedOrderInput.EnumWHereAboveBelowType.Above_Executed_Price, AboveBelowExecutedOrderInput.EnumWHereAboveBelowType.Below_Executed_Price, AboveBelowExecutedOrderInput.EnumWHereAboveBelowType.Above_Candle_Metric_At_Executed_Price, AboveBelowExecutedOrderInput.EnumWHereAboveBelowType.Below_Candle_Metric_At_Executed_Price

                If ExecutedValue > 0 Then
                    e.Symbol = EntrySymbol
                    Dim Chain As HistoricalDataPointChain = e.garleDor.Data.OHLC(e)
                    Dim DPCount As Integer = Chain.Data.Count
                    ' The last candle dated at or before the execution is the entry candle. The
                    ' candle-metric modes read it, and it is Nothing when every candle is newer
                    ' than the execution.
                    Dim LastOrderCandleIndex As HistoricalDataPoint = Chain.Data.LastOrDefault(Function(p) p.Date <= ExecutedTime)

                    If DPCount > 0 Then
                        ' The range starts and ends at DPCount - 1, so only the newest candle is
                        ' ever evaluated.
                        For index As Integer = DPCount - 1 To DPCount - 1
                            Dim DP As HistoricalDataPoint = Chain.Data(index)
                            Select Case DoCalculations(ExecutedValue, DP, e, LastOrderCandleIndex, Nothing)
                                Case DataHelper.BullBearBehavior3Options.Bullish
                                    ' Buy signals sit at the candle low and sell signals at the
                                    ' candle high.
                                    Results.Data.Add(New Addin.SignalOutputItem(DP.Low, DP.Date, Addin.SignalOutputItem.EnumSignalType.Buy))
                                Case DataHelper.BullBearBehavior3Options.Bearish
                                    Results.Data.Add(New Addin.SignalOutputItem(DP.High, DP.Date, Addin.SignalOutputItem.EnumSignalType.Sell))
                            End Select
                        Next
                    Else
                        Results.Errors.Add("Candle Data not ready")
                    End If

                End If

            Case AboveBelowExecutedOrderInput.EnumWHereAboveBelowType.Before_Executed_Time, AboveBelowExecutedOrderInput.EnumWHereAboveBelowType.After_Executed_Time

                ' Time modes give no signal while no executed price was found.
                If ExecutedValue > 0 Then ResultBullBearBehavior = DoCalculations(ExecutedTime, e) Else ResultBullBearBehavior = DataHelper.BullBearBehavior3Options.Neutral
                ' This point carries only the data source's current time. Its price fields are
                ' left as constructed.
                Dim DP As New HistoricalDataPoint With {
                    .Date = e.DataSourceContext.CurrentTime
                }
                Select Case ResultBullBearBehavior
                    Case DataHelper.BullBearBehavior3Options.Bullish
                        Results.Data.Add(New Addin.SignalOutputItem(DP.Low, DP.Date, Addin.SignalOutputItem.EnumSignalType.Buy))
                    Case DataHelper.BullBearBehavior3Options.Bearish
                        Results.Data.Add(New Addin.SignalOutputItem(DP.High, DP.Date, Addin.SignalOutputItem.EnumSignalType.Sell))
                End Select

        End Select

        Process(Results, e)

        Return Results

    End Function

    ''' <summary>
    ''' Decides a price mode. In quote modes DP and BaseEntryDataPoint are Nothing, and in candle
    ''' modes Quote is Nothing.
    ''' </summary>
    Private Function DoCalculations(ByVal ExecutedQuote As Decimal, ByVal DP As HistoricalDataPoint, ByVal e As AboveBelowExecutedOrderInput, ByVal BaseEntryDataPoint As HistoricalDataPoint, ByVal Quote As Abstracts.Quote) As DataHelper.BullBearBehavior3Options

        Dim ResultBullBearBehavior As DataHelper.BullBearBehavior3Options
        Dim ResultBool As Boolean
        Dim AdjustDPEX As Decimal = ExecutedQuote

        ' Shifts the entry price by the configured offset. For example, an entry of 50 with an
        ' offset that yields +0.5 becomes 50.5. Only the plain above and below cases use this
        ' shifted value.
        AdjustDPEX += Abstracts.MarketMath.GetOffsetPrice(AdjustDPEX, e.Offset, e.Offset_Unit, Quote)

        Dim DPT As Decimal

        Select Case e.When
            Case AboveBelowExecutedOrderInput.EnumWHereAboveBelowType.Above_Executed_Price_Using_Quotes_Only, AboveBelowExecutedOrderInput.EnumWHereAboveBelowType.Below_Executed_Price_Using_Quotes_Only
                ' Quote modes take the trigger from the live quote, and all other modes take it
                ' from the candle.
                DPT = Quote.GetPriceFromPriceType(e.Trigger_Price_Quotes_Only)
            Case Else
                DPT = DP.GetPricePointValue(e.Trigger_Price)
        End Select

        Select Case e.When
            Case AboveBelowExecutedOrderInput.EnumWHereAboveBelowType.Above_Executed_Price, AboveBelowExecutedOrderInput.EnumWHereAboveBelowType.Above_Executed_Price_Using_Quotes_Only
                ' Above is strict. With an adjusted entry of 50.5, a trigger of 51 passes and a
                ' trigger of 50.5 does not.
                ResultBool = AdjustDPEX < DPT
            Case AboveBelowExecutedOrderInput.EnumWHereAboveBelowType.Below_Executed_Price, AboveBelowExecutedOrderInput.EnumWHereAboveBelowType.Below_Executed_Price_Using_Quotes_Only
                ResultBool = AdjustDPEX > DPT
            Case AboveBelowExecutedOrderInput.EnumWHereAboveBelowType.Above_Candle_Metric_At_Executed_Price
                ' Compares the entry candle's chosen metric with the current candle's trigger
                ' price, ignoring the offset. The comparison is inclusive, and a missing entry
                ' candle gives false.
                ResultBool = BaseEntryDataPoint IsNot Nothing AndAlso BaseEntryDataPoint.GetPricePointValue(e.Candle_Metric) <= DPT
            Case AboveBelowExecutedOrderInput.EnumWHereAboveBelowType.Below_Candle_Metric_At_Executed_Price
                ResultBool = BaseEntryDataPoint IsNot Nothing AndAlso BaseEntryDataPoint.GetPricePointValue(e.Candle_Metric) >= DPT
        End Select

        If ResultBool Then
            ' A met condition becomes Bullish or Bearish depending on GenerateSignals. Any other
            ' setting leaves it Neutral.
            Select Case e.GenerateSignals
                Case Addin.SignalOutputItem.EnumSignalMinimalTypes.Buy
                    ResultBullBearBehavior = DataHelper.BullBearBehavior3Options.Bullish
                Case Addin.SignalOutputItem.EnumSignalMinimalTypes.Sell
                    ResultBullBearBehavior = DataHelper.BullBearBehavior3Options.Bearish
                Case Else
                    ResultBullBearBehavior = DataHelper.BullBearBehavior3Options.Neutral
            End Select
        Else
            ResultBullBearBehavior = DataHelper.BullBearBehavior3Options.Neutral
        End If

        DoCalculations = ResultBullBearBehavior

    End Function

    ''' <summary>
    ''' Decides the time modes using only the time of day, so the execution date plays no part.
    ''' </summary>
    Private Function DoCalculations(ByVal ExecutedTime As Date, ByVal e As AboveBelowExecutedOrderInput) As DataHelper.BullBearBehavior3Options

        Dim ResultBullBearBehavior As DataHelper.BullBearBehavior3Options
        Dim ResultBool As Boolean
        ' Converts the candle count from market open into a time-of-day span at the input's
        ' interval.
        Dim TS As TimeSpan = HistoricalDataPointChain.ConvertCandleToTime(e.Candles_From_Market_Open, e.Interval)

        Select Case e.When
            Case AboveBelowExecutedOrderInput.EnumWHereAboveBelowType.Before_Executed_Time
                ' Before holds when the converted time is later than the execution time. For
                ' example, 10:00 against an execution at 09:45 gives true, and equal times fail
                ' both modes.
                ResultBool = TS > ExecutedTime.TimeOfDay
            Case AboveBelowExecutedOrderInput.EnumWHereAboveBelowType.After_Executed_Time
                ResultBool = TS < ExecutedTime.TimeOfDay
        End Select

        If ResultBool Then
            Select Case e.GenerateSignals
                Case Addin.SignalOutputItem.EnumSignalMinimalTypes.Buy
                    ResultBullBearBehavior = DataHelper.BullBearBehavior3Options.Bullish
                Case Addin.SignalOutputItem.EnumSignalMinimalTypes.Sell
                    ResultBullBearBehavior = DataHelper.BullBearBehavior3Options.Bearish
                Case Else
                    ResultBullBearBehavior = DataHelper.BullBearBehavior3Options.Neutral
            End Select
        Else
            ResultBullBearBehavior = DataHelper.BullBearBehavior3Options.Neutral
        End If

        DoCalculations = ResultBullBearBehavior

    End Function

End Class
