' Computes the Awesome Oscillator as a fast moving average minus a slow moving average over OHLC
' bars, then emits a signal wherever the enabled value and histogram tests pass. Bars come from
' the platform's OHLC request, optionally after the previous trading day's bars, and feed two
' moving-average lines. The lines are paired by index into OscillatorPoint values. A second pass
' walks those points in order, keeping a copy of the prior point to judge crossings and histogram
' color, and adds SignalOutputItem entries before Process is called on the output.
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Data
Imports Definitions
<Serializable()>
Public NotInheritable Class Awesome_Oscillator
    Inherits LocalSignalBase
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Return New AddinClassInfo() With {.Title = "[i] Awesome Oscillator",
                                          .Description = "Provides buy /sell signals based on technical values of the Awesome Oscillator.",
                                          .UniqueGUID = "0F1F91D2-A889-4237-A25E-A8D46258101A",
                                          .AddinType = AddinClassInfo.EnumAddinType.Strategy_Signal,
                                          .Released = New Date(2016, 3, 27),
                                          .QuickInfoURL = "http://help.tradingdesk.example/datawarehouse/help/manual/05_working_with_the_desk/_strategies/strategy_reference/signals/20_Awesome_Oscillator.htm"}
        End Get
    End Property
    Public Function GetData(ByVal e As Awesome_OscillatorInput) As SignalOutput

        Dim Output As New SignalOutput

        ' Invalid input returns at once with no data. The input's own errors are copied across,
        ' and a generic message is added only if it supplied none.
        If Not e.IsValid Then
            Output.Errors.Clear()
            Output.Errors.Add(e.Errors)
            If Not Output.Errors.HasErrors Then Output.Errors.Add("Check input")
            Return Output
        End If

        Dim Data As HistoricalDataPointChain = e.garleDor.Data.OHLC(e)

        ' When enabled, the previous trading day's bars are fetched and today's bars are appended
        ' after them, so the averages can draw on both days. If that day isn't ready, the call
        ' stops with an error rather than going on with today's bars alone.
        If Data.IsDataReady AndAlso e.Append_Previous_Trading_Day Then
            Dim DataPrevious As HistoricalDataPointChain = e.garleDor.Data.OHLC(e.Symbol, e.Interval, MarketMath.GetPreviousTradingDay(e.DataSourceContext.CurrentTime, True))

            If DataPrevious Is Nothing OrElse Not DataPrevious.IsDataReady Then Output.Errors.Add("Previous trading day not ready") : Return Output
            DataPrevious.AddRange(Data.Data)
            Data = DataPrevious
        End If

        If Data.IsDataReady Then

            '' SlowData
            Dim SlowInput = CType(e.Copy, Awesome_OscillatorInput)
            ' The two averages use copies of the input that differ only in Period, which is what
            ' the moving-average helper is given. The slow line uses Slow_Period and the fast line
            ' uses Fast_Period.
            SlowInput.Period = e.Slow_Period
            Dim SlowMA = DataHelper.GetMovingAverageLine(SlowInput, Data, SlowInput.Moving_Average_Type)

            If Not SlowMA.Data.Any Then Output.Errors.Add("No data") : Return Output

            '' FastData
            Dim FastInput = CType(e.Copy, Awesome_OscillatorInput)
            FastInput.Period = e.Fast_Period
            Dim FastMA = DataHelper.GetMovingAverageLine(FastInput, Data, FastInput.Moving_Average_Type)
            If Not FastMA.Data.Any Then Output.Errors.Add("No data") : Return Output

            Dim FastData = FastMA.Data(0)
            Dim SlowData = SlowMA.Data(0)

            Dim tempResults As New List(Of OscillatorPoint)

            '' Run data through the formula
            For TargetOutputDat = e.Slow_Period - e.Fast_Period To FastData.Data.Count - 1
                Dim FastPoint = FastData.Data(TargetOutputDat)
                Dim SlowPoint = SlowData.Data(TargetOutputDat - (e.Slow_Period - e.Fast_Period))
                tempResults.Add(New OscillatorPoint(FastPoint.Date, FastPoint.Value - SlowPoint.Value))
            Next

            Dim Previous As OscillatorPoint = Nothing
            For Each ae In tempResults
                Dim isSignal As Boolean = False
                Dim ishistogram As Boolean = False
                Dim isFinalSignal As Boolean = False

                ' Histogram tests need a previous point, so the first point never passes them and
                ' keeps FlagColor Neither. Green and Red only compare values. The transition types
                ' also check the previous color, where Neither counts as either side. Color is set
                ' after the test, and an unchanged value counts as Red.
                If e.Use_Histogram_Levels AndAlso Previous IsNot Nothing Then
                    Select Case e.Histogram_Level_Type
                        Case Awesome_OscillatorInput.EnumHistogramLevelType.Green
                            ishistogram = ae.Value > Previous.Value
                        Case Awesome_OscillatorInput.EnumHistogramLevelType.Green_To_Red
                            ishistogram = ae.Value < Previous.Value AndAlso (Previous.FlagColor = OscillatorPoint.EnumFlagColor.Green OrElse Previous.FlagColor = OscillatorPoint.EnumFlagColor.Neither)
                        Case Awesome_OscillatorInput.EnumHistogramLevelType.Red
                            ishistogram = ae.Value < Previous.Value
                        Case Awesome_OscillatorInput.EnumHistogramLevelType.Red_to_Green
                            ishistogram = ae.Value > Previous.Value AndAlso (Previous.FlagColor = OscillatorPoint.EnumFlagColor.Red OrElse Previous.FlagColor = OscillatorPoint.EnumFlagColor.Neither)
                    End Select

                    If ae.Value > Previous.Value Then
                        ae.FlagColor = OscillatorPoint.EnumFlagColor.Green
                    Else
                        ae.FlagColor = OscillatorPoint.EnumFlagColor.Red
                    End If
                End If

                If e.Use_Value_Signal Then
                    Select Case e.Value_Signal_Type
                        Case Awesome_OscillatorInput.EnumValueSignalType.Anytime_Above_Zero
                            isSignal = ae.Value > 0
                        Case Awesome_OscillatorInput.EnumValueSignalType.Anytime_Below_Zero
                            isSignal = ae.Value < 0
                        Case Awesome_OscillatorInput.EnumValueSignalType.Crossing_Above_Zero
                            ' A crossing needs a strict change of sign, so a move from exactly 0
                            ' to a positive value is not a crossing above zero.
                            If Previous IsNot Nothing Then isSignal = ae.Value > 0 And Previous.Value < 0
                        Case Awesome_OscillatorInput.EnumValueSignalType.Crossing_Below_Zero
                            If Previous IsNot Nothing Then isSignal = ae.Value < 0 And Previous.Value > 0
                    End Select
                End If

                ' Stores a fresh copy, so the next point compares against this point's value and
                ' its color.
                Previous = New OscillatorPoint(ae.Date, ae.Value) With {.FlagColor = ae.FlagColor}

                ' With both tests on, a point must pass both. With neither on, no point ever
                ' signals.
                If e.Use_Histogram_Levels AndAlso e.Use_Value_Signal Then
                    isFinalSignal = If(isSignal = False, False, ishistogram)
                ElseIf e.Use_Histogram_Levels Then
                    isFinalSignal = ishistogram
                ElseIf e.Use_Value_Signal Then
                    isFinalSignal = isSignal
                End If

                If isFinalSignal = True Then
                    ' The signal price is the High of the source bar whose date matches the
                    ' oscillator point.
                    Dim k = Data.Data.Where(Function(pp) pp.Date = ae.Date).FirstOrDefault
                    Output.Data.Add(New SignalOutputItem(k.High, ae.Date, e.Signals))
                End If
            Next

            Call Process(Output, e)

        Else
            Output.Errors.Add("Data not ready!")
        End If

        Return Output

    End Function


End Class
