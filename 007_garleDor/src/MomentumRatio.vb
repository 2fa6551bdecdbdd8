''' <summary>
''' Turns each bar's selection window into buy and sell signals from the share of bullish versus
''' bearish momentum among its candles. GetData validates the input and uses IsDataReady to check
''' that enough bars exist. For every bar it then gets the bar's window from
''' DataHelper.GetSelectionData and has the input score each candle through GetMomentumComplete. The
''' summed scores become two ratios, which the four-argument Operator tests against user bounds, and
''' the signals go to Process before being returned.
''' </summary>
<Serializable>
Public NotInheritable Class MomentumRatio
	Inherits LocalSignalBase

    ''' <summary>
    ''' Registration details read by the add-in host: title, description, fixed identifier, add-in
    ''' type and version number.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Return New Addin.AddinClassInfo With { _
                             .Title = "[i] Momentum Ratio", _
                             .Description = "Provides buy /sell signals based on the ratio of bullish to bearish candles within a specific range.", _
                             .UniqueGUID = "AA5D9DC6-0C06-4744-BADD-64368890A289", _
                             .AddinType = Addin.AddinClassInfo.EnumAddinType.SystemIndicator, _
                             .Released = New DateTime(2017, 7, 18), _
                             .Version = 4, _
                             .QuickInfoURL = "http://www.vendor.example/datawarehouse/help/manual/05_working_with_app/_strategies/strategy_reference/signals/20_Momentum_Ratio.htm"}
        End Get
    End Property
    Function GetData(ByVal e As MomentumRatioInput) As Addin.SignalOutput
        Dim Output As New Addin.SignalOutput

        ' The input's own errors are copied, and a generic message is added if it reported none,
        ' so bad settings never produce an output without errors.
        If Not e.IsValid Then
            Output.Errors.Clear()
            Output.Errors.Add(e.Errors)
            If Not Output.Errors.HasErrors Then
                Output.Errors.Add("Check input")
            End If
            Return Output
        End If
        Dim HD As Data.HistoricalDataPointChain = e.garleDor.Data.OHLC(e)

        Dim i As Integer
        Dim y As Integer = HD.Data.Count


        If IsDataReady(e, HD) Then
            Dim start As Int32 = 1 + e.Selection_Shift


            Dim Requires2Candles As Boolean = e.Requires2CandlesMinimum

            Dim Counter As Int32
            Dim sd As List(Of Data.HistoricalDataPoint)
            Dim WindowSize As Int32
            Dim Iteration As Int32
            Dim PreviousCandle As Data.HistoricalDataPoint

            Dim Bullish As Decimal
            Dim Bearish As Decimal
            Dim BullishAbs As Decimal
            Dim Value As Decimal

            For i = 0 To y - 1
                sd = DataHelper.GetSelectionData(e, HD, i)
                If sd Is Nothing OrElse Not sd.Any Then
                    Continue For
                End If
                WindowSize = sd.Count
                ' Counter (1-based) and Iteration (0-based) are captured by the lambda and reset
                ' for each window. ToList runs the Select at once and in list order, so both
                ' follow the current candle's position.
                Counter = 0
                Iteration = -1
                Dim rlist = sd.
                    Select(Of MomentumResponse)(Function(c)
                                                    Iteration += 1
                                                    Counter += 1
                                                    ' The first candle has no predecessor, so it returns
                                                    ' Nothing and is filtered out. A window of N candles
                                                    ' then yields N-1 scores, while Counter still counts
                                                    ' the skipped candle.
                                                    If Requires2Candles AndAlso Iteration = 0 Then Return Nothing
                                                    If Requires2Candles Then
                                                        PreviousCandle = sd(Iteration - 1)
                                                    End If
                                                    Return e.GetMomentumComplete(c, PreviousCandle, WindowSize, Counter)
                                                End Function).
                    Where(Function(x) x IsNot Nothing). _
                    ToList()
                If rlist.Any Then
                    Dim currentBar As Data.HistoricalDataPoint = HD.Data(i)

                    ' Bullish here is the total of absolute bullish and bearish scores and is the
                    ' denominator of both ratios. For example, bullish 3 and bearish 1 give a
                    ' total of 4, a buy ratio of 0.75 and a sell ratio of 0.25.
                    Bullish = rlist.Sum(Function(n) Math.Abs(n.Bullishness) + Math.Abs(n.Bearishness))
                    Bearish = rlist.Sum(Function(n) Math.Abs(n.Bearishness))
                    BullishAbs = rlist.Sum(Function(n) Math.Abs(n.Bullishness))
                    ' A zero total would divide by zero, so windows with no momentum give no
                    ' signal.
                    If Bullish > 0 Then
                        If currentBar IsNot Nothing Then

                            Value = BullishAbs / Bullish
                            ' Buy and sell are tested separately, so one bar can get both signals:
                            ' a buy at its low and a sell at its high.
                            If [Operator](Value, e.Bullish_Operator, e.Bullish_Value_1, e.Bullish_Value_2) Then
                                Output.Data.Add(New Addin.SignalOutputItem(currentBar.Low, currentBar.Date, Addin.SignalOutputItem.EnumSignalType.Buy))
                            End If

                            Value = Bearish / Bullish
                            If [Operator](Value, e.Bearish_Operator, e.Bearish_Value_1, e.Bearish_Value_2) Then
                                Output.Data.Add(New Addin.SignalOutputItem(currentBar.High, currentBar.Date, Addin.SignalOutputItem.EnumSignalType.Sell))
                            End If
                        End If
                    End If


                End If
            Next
            Me.Process(Output, e)
        Else
            Output.Errors.Add("Data not ready!")
        End If

        Return Output
    End Function
    ''' <summary>
    ''' Compares A/B with C and returns False, without dividing, when either A or B is zero. For
    ''' example, A=6, B=4 and C=1 give 1.5 &gt; 1, which is True.
    ''' </summary>
    Private Function [Operator](ByVal A As Decimal, ByVal B As Decimal, ByVal C As Decimal) As Boolean
        If A = 0 OrElse B = 0 Then Return False
        Return (A / B) > C
    End Function
    ''' <summary>
    ''' With no window size, or when partial windows are allowed, two bars are enough. Otherwise the
    ''' bar count must exceed size plus shift, so size 10 with shift 2 needs 13 bars.
    ''' </summary>
    Private Function IsDataReady(ByVal e As MomentumRatioInput, ByVal HD As Data.HistoricalDataPointChain) As Boolean
        If e.Selection_Window_Size < 1 OrElse Not e.Selection_Window_All_Candles_Required Then
            Return HD.Data.Count > 1
        Else
            Return HD.Data.Count > e.Selection_Window_Size + e.Selection_Shift
        End If
    End Function
    ''' <summary>
    ''' Summing the steps telescopes to last close minus first close: closes 10, 12, 11 give 2 +
    ''' (-1) = 1. One bar returns its body size, and an empty list returns zero.
    ''' </summary>
    Private Function GetROC(ByVal sd As List(Of Data.HistoricalDataPoint)) As Decimal
        If sd.Count > 1 Then
            Dim Total As Decimal
            For i As Integer = 1 To sd.Count - 1
                Total += sd(i).Close - sd(i - 1).Close
            Next
            Return Total
        Else
            If sd.Count = 1 Then
                Return sd(0).BodySize
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Adds only rising close-to-close steps, so closes 10, 12, 11, 14 give 2 + 3 = 5. Fewer than
    ''' two bars give zero.
    ''' </summary>
    Private Function GetROCOnlyPositive(ByVal sd As List(Of Data.HistoricalDataPoint), ByVal OnlyPositive As Boolean) As Decimal
        If sd.Count > 1 Then
            Dim dp As Data.HistoricalDataPoint
            Dim roc As Decimal
            Dim Total As Decimal
            For i As Integer = 1 To sd.Count - 1
                dp = sd(i)
                roc = dp.Close - sd(i - 1).Close
                If roc > 0 Then Total += roc
            Next
            Return Total
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Delegates to CompareValues, passing the chosen operator and both bound values.
    ''' </summary>
    Private Function [Operator](ByVal A As Decimal, ByVal Op As Abstracts.CommonShared.EnumOperatorTypes, ByVal Val1 As Decimal, ByVal Val2 As Decimal) As Boolean
        Return Abstracts.CommonShared.CompareValues(A, Op, Val1, Val2)
    End Function
End Class
