''' <summary>
''' Produces buy and sell signals from the rate of change between two bars of historical data.
''' GetData walks each bar from the first one that has a full look-back window. It pairs that bar
''' with the bar Selection_Window_Size positions earlier, with both moved back by Selection_Shift.
''' CalcBarType then classifies the pair as bullish, bearish or neutral. Bullish bars become long
''' signals at the bar's low and bearish bars become short signals at its high, and the collected
''' list is passed to Process.
''' </summary>
<Serializable>
Public NotInheritable Class RateOfChange
    Inherits LocalSignalBase

    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Dim o As New Addin.AddinClassInfo
            o.Title = "[i] Rate of Change"
            o.Description = "Signals buy or sell based on rate of change criteria. Expressed in percentages, ROC maybe more than 100% and less 0%"
            o.UniqueGUID = "71EC3E79-2E72-49D4-B415-CFA76F7B96F4"
            o.AddinType = Addin.AddinClassInfo.EnumAddinType.SignalOrCriteria
            o.Released = New Date(2016, 4, 12)
            o.QuickInfoURL = "http://www.vendor.example/datawarehouse/help/manual/05_working_with_garledor/_strategies/strategy_reference/signals/20_Rate_Of_Change.htm"
            Return o
        End Get
    End Property

    Public Function GetData(ByVal e As RateOfChangeInput) As Addin.SignalOutput
        Dim retVal As New Addin.SignalOutput
        If e.IsValid = False Then
            retVal.Errors.Clear()
            retVal.Errors.Add(e.Errors)
            If retVal.Errors.HasErrors = False Then retVal.Errors.Add("Check input")
            Return retVal
        End If
        Dim h = e.garleDor.Data.OHLC(e)
        Dim cnt As Integer = h.Data.Count
        Dim i As Integer = e.Selection_Shift + e.Selection_Window_Size 'start
        ' A realtime request switches the input object itself to Candle_Sticks, so the change
        ' stays on e after this call returns.
        If e.RequestHint = Addin.InputBase.EnumRequestHint.RealtimeSignal And e.Mode = RateOfChangeInput.EnumMode.Use_Current_Quote Then
            e.Mode = RateOfChangeInput.EnumMode.Candle_Sticks
        End If
        Dim q As Abstracts.Quote
        Select Case e.Mode
            ' q is assigned only in quote mode, and CalcBarType reads it only in that mode.
            Case RateOfChangeInput.EnumMode.Use_Current_Quote : q = e.garleDor.Data.Quote(e.Symbol)
        End Select
        ' The data needs more bars than Shift plus Window. Example: with Shift 0, Window 2 and
        ' five bars, z runs from 2 to 4, comparing bar 4 with bar 2, bar 3 with bar 1 and bar 2
        ' with bar 0.
        If cnt > (e.Selection_Shift + e.Selection_Window_Size) Then
            ' In quote mode only the newest bar is evaluated, because the live quote supplies the
            ' current price.
            If e.Mode = RateOfChangeInput.EnumMode.Use_Current_Quote Then i = cnt - 1
            For z As Integer = i To cnt - 1
                Dim current = h.Data.ElementAtOrDefault(z - e.Selection_Shift)
                Dim prev = h.Data.ElementAtOrDefault(z - (e.Selection_Shift + e.Selection_Window_Size))
                Dim lookup = CalcBarType(current, prev, e, q)
                Select Case lookup
                    Case DataHelper.BullBearBehavior3Options.Bullish : retVal.Data.Add(New Addin.SignalOutputItem(current.Low, current.Date, Addin.SignalOutputItem.EnumSignalType.Long))
                    Case DataHelper.BullBearBehavior3Options.Bearish : retVal.Data.Add(New Addin.SignalOutputItem(current.High, current.Date, Addin.SignalOutputItem.EnumSignalType.Short))
                End Select
            Next
            Process(retVal, e)
        End If
        Return retVal
    End Function

    Private Function CalcBarType(ByVal Current As Data.HistoricalDataPoint, ByVal Prev As Data.HistoricalDataPoint, ByVal e As RateOfChangeInput, ByVal q As Abstracts.Quote) As DataHelper.BullBearBehavior3Options
        Try
            Dim c As Decimal
            Select Case e.Mode
                Case RateOfChangeInput.EnumMode.Candle_Sticks : c = Current.GetPricePointValue(e.Current_Price_type)
                Case RateOfChangeInput.EnumMode.Use_Current_Quote : c = q.GetPriceFromPriceType(e.Current_Quote_Price_type)
            End Select
            Dim p As Decimal = Prev.GetPricePointValue(e.Previous_Price_type)
            ' Example: c 110, p 100 and Rate_Factor 100 give ((110 - 100) / 100) * 100 = 10. A p
            ' of zero throws, and the empty Catch turns that bar into Neutral.
            Dim roc As Decimal = ((c - p) / p) * e.Rate_Factor
            ' The bullish test runs first, so a bar that meets both conditions is reported as
            ' bullish. sig_sell skips this test, and sig_buy skips the bearish test below.
            If e.Include <> Addin.SignalOutputItem.BuySellInclusionFilter.sig_sell Then
                Dim b As Decimal = e.GetBullishTargetValue()
                Select Case e.Bullish_When
                    ' With the default Above and a target of 0, a roc of 10 gives 0 < 10, so the
                    ' bar is bullish.
                    Case DataHelper.EnumLevelAboveBelowType.Above : If b < roc Then Return DataHelper.BullBearBehavior3Options.Bullish
                    Case DataHelper.EnumLevelAboveBelowType.Below : If b > roc Then Return DataHelper.BullBearBehavior3Options.Bullish
                End Select
            End If
            If e.Include <> Addin.SignalOutputItem.BuySellInclusionFilter.sig_buy Then
                Dim br As Decimal = e.GetBearTargetValue()
                Select Case e.Bearish_When
                    Case DataHelper.EnumLevelAboveBelowType.Above : If br < roc Then Return DataHelper.BullBearBehavior3Options.Bearish
                    Case DataHelper.EnumLevelAboveBelowType.Below : If br > roc Then Return DataHelper.BullBearBehavior3Options.Bearish
                End Select
            End If
        Catch

        End Try
        Return DataHelper.BullBearBehavior3Options.Neutral 'default not signal
    End Function

End Class
