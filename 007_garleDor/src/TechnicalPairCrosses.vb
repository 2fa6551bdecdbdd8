' Turns two technical-indicator series into buy and sell signals where the series cross. GetData
' validates the TechnicalCrossesInput, loads OHLC prices and runs the slow and fast indicators
' through DataHelper.GetDataFromAddin. It then rescales both series against the price range if the
' indicators differ, shifts the slow series by its offset and passes both to
' DataHelper.ToPairCrossingBuySellSignals. When the indicators differ, each signal's value is
' replaced by the matching candle's low or high before Process runs on the result.
Imports garleDor.Addin
Imports garleDor.Data

<Serializable>
Public NotInheritable Class TechnicalPairCrosses
    Inherits LocalSignalBase

    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Dim Info As New AddinClassInfo With {.Title = "[i] Technical Pair Crosses", .Description = "Provides buy /sell signals based on any combination of technical values crossing."}
            With Info
                .UniqueGUID = "7269A795-6748-4C80-B1B5-EF9F38FF1A63"
                .AddinType = AddinClassInfo.EnumAddinType.Signal
                .Released = New Date(2013, 8, 1)
                .QuickInfoURL = "http://www.signal-docs.example/help/manual/signals/20_Technical_Pair_Crosses.htm"
            End With
            Return Info
        End Get
    End Property

    Friend Function GetParameterArray(ByVal e As TechnicalCrossesInput) As Object
        ' Seven elements in a fixed order: start index, end index, close values, period, begin
        ' index, length and return values; any reader must index into the array by that position.
        Return New Object() {e.In_StartIndex, e.In_EndIndex, e.In_CloseValues, e.Period, e.Out_BeginIndex, e.Out_ValuesLength, e.Out_ReturnValues}
    End Function

    Public Function GetData(ByVal e As TechnicalCrossesInput) As Addin.SignalOutput
        Dim Return_Value As New SignalOutput
        Dim Price_Data As HistoricalDataPointChain
        Dim Is_Different As Boolean
        Dim Slow_Output, Fast_Output As TechnicalOutput
        Dim Max_High, Min_Low As Double
        Dim Offset_Ticks As Decimal
        ' Invalid input returns at once with the input's errors copied over, or with "Check input"
        ' if IsValid left no error.
        If e.IsValid = False Then
            With Return_Value
                .Errors.Clear()
                .Errors.Add(e.Errors)
                If .Errors.HasErrors = False Then
                    .Errors.Add("Check input")
                End If
            End With
            Return Return_Value
        End If
        Price_Data = e.garleDor.Data.OHLC(e)
        Is_Different = False
        If Price_Data.Data.Count > 0 Then
            Dim Technical_Input As New GenericTechincalInput
            ' Connection details and then settings are taken from the caller's input, so both
            ' indicator requests share its symbol, interval and range.
            Technical_Input.ConnectFrom(e)
            Technical_Input.CopyFrom(e)
            Slow_Output = DataHelper.GetDataFromAddin(Technical_Input, e.Slow_Period, e.Slow_Technical)
            ' The placeholder resolves to the slow key for this run only, and the caller's
            ' Fast_Technical is left as it was.
            Dim Fast_Key As String = e.Fast_Technical
            If Fast_Key = TechnicalCrossesInput.MatchString Then
                Fast_Key = e.Slow_Technical
            End If
            Fast_Output = DataHelper.GetDataFromAddin(Technical_Input, e.Fast_Period, Fast_Key)
            ' Identical keys, for example the match placeholder resolved to the slow key, put both
            ' series on the same scale, so normalization is skipped.
            Is_Different = e.Slow_Technical <> Fast_Key
            If Is_Different Then
                ' The max high and min low of the whole loaded range are passed for both series,
                ' so two different indicators are rescaled against the same bounds before
                ' crossings are compared.
                Max_High = Price_Data.Data.Max(Function(p) p.High)
                Min_Low = Price_Data.Data.Min(Function(p) p.Low)
                DataHelper.NormalizeDataValuesToHighLowPCT(Fast_Output.Data(0), CDec(Max_High), CDec(Min_Low))
                DataHelper.NormalizeDataValuesToHighLowPCT(Slow_Output.Data(0), CDec(Max_High), CDec(Min_Low))
            End If
            ' Only the first series of each output is used; the slow one is moved by
            ' Slow_Period_Offset intervals before crossings are looked for.
            DataHelper.ShiftDataValue(Slow_Output.Data(0), e.Slow_Period_Offset, e.Interval)
            Return_Value = DataHelper.ToPairCrossingBuySellSignals(Fast_Output.Data(0), Slow_Output.Data(0), e.Slow_Period_Offset, e.Interval)
            If Return_Value.Data.Count > 0 Then
                ' Ticks per interval times the offset; with an offset of 1.5 and an interval of T
                ' ticks, each signal date is moved 1.5T ticks, rounded by CLng, to find its
                ' candle.
                Offset_Ticks = HistoricalDataPointChain.IntervalToTicks(e.Interval) * e.Slow_Period_Offset
                If Is_Different Then
                    Dim Signal_Date As Date
                    For Each Signal As SignalOutputItem In Return_Value.Data
                        Signal_Date = Signal.Date.AddTicks(CLng(Offset_Ticks))
                        ' Candles are matched by exact date, so a signal with no matching candle
                        ' keeps its value, and if several candles match, the last one wins; buys
                        ' take the low, sells take the high, and other signal types are left as
                        ' they are.
                        Price_Data.Data.Where(Function(ss) ss.Date = Signal_Date).ToList.ForEach(Sub(dp)
                                                                                                   Select Case Signal.SignalType
                                                                                                       Case SignalOutputItem.EnumSignalType.Buy
                                                                                                           Signal.Value = CDec(dp.Low)
                                                                                                       Case SignalOutputItem.EnumSignalType.Sell
                                                                                                           Signal.Value = CDec(dp.High)
                                                                                                   End Select
                                                                                               End Sub)
                    Next
                End If
                Process(Return_Value, e)
            End If
        Else
            Return_Value.Errors.Add("Data not ready!")
        End If
        ' Setting the ByVal parameter and the local to Nothing only drops this method's
        ' references; the caller's input object is unchanged.
        e = Nothing
        Price_Data = Nothing
        Return Return_Value
    End Function

End Class
