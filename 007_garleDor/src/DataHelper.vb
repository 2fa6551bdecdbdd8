Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports garleDor.Addin
Imports garleDor.Data
Imports garleDor.Enums

''' <summary>
''' The add-ins' shared rules: candle windows, averages, true ranges, moving averages (TA-Lib by
''' name, VWAP and the Kalman filter), crossings, normalisation, signal post-processing and the
''' loading of the pack's own add-ins.
''' </summary>
Public Module DataHelper

#Region " Enums "

    Public Enum BullBearBehavior2Options
        Bullish
        Bearish
    End Enum

    Public Enum BullBearBehavior3Options
        Bullish
        Bearish
        Neutral
    End Enum

    Public Enum BullBearBehavior3OptionAny
        Bullish
        Bearish
        Either
    End Enum

    Public Enum EnumLevelAboveBelowType
        Above
        Below
    End Enum

    ''' <summary>UP is 0 and DOWN 1: callers cast a comparison result to this type.</summary>
    Public Enum EnumDirection_3_Choices
        UP = 0
        DOWN = 1
        NEITHER = 2
    End Enum

    Public Enum EnumHighLow
        High_Point
        Low_Point
    End Enum

    Public Enum EnumIntradayMetrics
        Open
        High
        Low
        Previous_Close
        Midpoint
    End Enum

    ''' <summary>Same numbers as CommonShared.EnumOperatorTypes, which it is compared through.</summary>
    Public Enum EnumOperatorTypeSimple
        Equal = 1
        Greater_Than = 2
        Less_Than = 3
        Greater_Than_or_Equal = 4
        Less_Than_or_Equal = 5
    End Enum

    Public Enum EnumSignalMethod
        Crossing_Above_or_Below
        Trading_Above_Or_Below
    End Enum

    ''' <summary>The preset levels are their own values (20, 80).</summary>
    Public Enum EnumTargetLevels
        Custom = 0
        __20 = 20
        __80 = 80
    End Enum

    ''' <summary>The TA-Lib functions by name; VWAP runs the pack's VWAP.</summary>
    Public Enum MovingAverageList
        Sma
        Ema
        Wma
        Dema
        Kama
        Tsf
        VWAP
    End Enum

    ''' <summary>MovingAverageList with the same numbers, plus the Kalman filter.</summary>
    Public Enum MovingAverageListPlus
        Sma
        Ema
        Wma
        Dema
        Kama
        Tsf
        VWAP
        Kalman_Filter
    End Enum

    Public Enum SizeComparer
        Larger
        Smaller
    End Enum

#End Region

#Region " Values and ranges "

    ''' <summary>The mean (Sma), exponential mean (EMA, smoothing 2/(n+1)) or median of the values; 0 when there are none.</summary>
    Public Function CalcAverage(Values As IEnumerable, Type As EnumMathAverageType) As Double
        Dim l As New List(Of Double)
        If Values IsNot Nothing Then
            For Each v In Values
                l.Add(Convert.ToDouble(v))
            Next
        End If
        If l.Count = 0 Then Return 0
        Select Case Type
            Case EnumMathAverageType.EMA
                Dim k = 2 / (l.Count + 1)
                Dim ema = l(0)
                For i = 1 To l.Count - 1
                    ema = l(i) * k + ema * (1 - k)
                Next
                Return ema
            Case EnumMathAverageType.Median
                l.Sort()
                Dim m = l.Count \ 2
                Return If(l.Count Mod 2 = 1, l(m), (l(m - 1) + l(m)) / 2)
            Case Else
                Return l.Average
        End Select
    End Function

    ''' <summary>Sum of value times weight over the sum of the weights; 0 when the weights add to 0.</summary>
    Public Function WeightedAverage(Values As List(Of Double), Weights As List(Of Double)) As Double
        Dim n = Math.Min(Values.Count, Weights.Count)
        Dim total = Weights.Take(n).Sum
        If total = 0 Then Return 0
        Return Enumerable.Range(0, n).Sum(Function(i) Values(i) * Weights(i)) / total
    End Function

    ''' <summary>
    ''' Holds Value between Minimum and Maximum. With ApplyZeroBounds False a bound of 0 is no
    ''' bound ("zeros are ignored").
    ''' </summary>
    Public Function Constrain(Value As Decimal, Minimum As Decimal, Maximum As Decimal, Optional ApplyZeroBounds As Boolean = True) As Decimal
        If (ApplyZeroBounds OrElse Minimum <> 0) AndAlso Value < Minimum Then Value = Minimum
        If (ApplyZeroBounds OrElse Maximum <> 0) AndAlso Value > Maximum Then Value = Maximum
        Return Value
    End Function

    Public Function ConstrainUpper(Value As Decimal, Maximum As Decimal) As Decimal
        Return Math.Min(Value, Maximum)
    End Function

    Public Function ConstrainLower(Value As Decimal, Minimum As Decimal) As Decimal
        Return Math.Max(Value, Minimum)
    End Function

    Public Function GetValid_1_to_0_Range(Value As Decimal) As Decimal
        Return Constrain(Value, 0D, 1D)
    End Function

    ''' <summary>True when Value lies between the two bounds (inclusive), in whichever order they come.</summary>
    Public Function InRange(Value As Double, Upper As Double, Lower As Double) As Boolean
        Return Value >= Math.Min(Upper, Lower) AndAlso Value <= Math.Max(Upper, Lower)
    End Function

    Public Function MeetsMinimum(Value As Decimal, Minimum As Decimal) As Boolean
        Return Value >= Minimum
    End Function

    Public Function MeetsMaximum(Value As Decimal, Maximum As Decimal) As Boolean
        Return Value <= Maximum
    End Function

    ''' <summary>The candle's full size (high - low) is at least Minimum.</summary>
    Public Function MeetsMinimumCandleSize(Candle As HistoricalDataPoint, Minimum As Decimal) As Boolean
        Return Candle.FullSize >= Minimum
    End Function

    ''' <summary>The candle's body is at least Minimum.</summary>
    Public Function MeetsMinimumBodySize(Candle As HistoricalDataPoint, Minimum As Decimal) As Boolean
        Return Candle.BodySize >= Minimum
    End Function

    ''' <summary>The candle's body is at most Maximum; a Maximum of 0 sets no limit.</summary>
    Public Function MeetsMaximumBodySize(Candle As HistoricalDataPoint, Maximum As Decimal) As Boolean
        Return Maximum <= 0 OrElse Candle.BodySize <= Maximum
    End Function

    ''' <summary>The candle's full size is at most Maximum; a Maximum of 0 sets no limit.</summary>
    Public Function MeetsMaximumCandleSize(Candle As HistoricalDataPoint, Maximum As Decimal) As Boolean
        Return Maximum <= 0 OrElse Candle.FullSize <= Maximum
    End Function

    Public Function MeetsMinimumDistance(A As Double, B As Double, Minimum As Double) As Boolean
        Return Math.Abs(A - B) >= Minimum
    End Function

    ''' <summary>A and B lie at most Maximum apart; a Maximum of 0 sets no limit.</summary>
    Public Function MeetsMaximumDistance(A As Double, B As Double, Maximum As Double) As Boolean
        Return Maximum <= 0 OrElse Math.Abs(A - B) <= Maximum
    End Function

    ''' <summary>Above: Value is higher than Level; Below: lower.</summary>
    Public Function IsABoveOrBelow(Type As EnumLevelAboveBelowType, Level As Decimal, Value As Decimal) As Boolean
        If Type = EnumLevelAboveBelowType.Above Then Return Value > Level
        Return Value < Level
    End Function

    ''' <summary>The change from From to [To] in percent; 0 when From is 0.</summary>
    Public Function PercentageChangeSimple(From As Double, [To] As Double) As Double
        If From = 0 Then Return 0
        Return ([To] - From) / From * 100
    End Function

    ''' <summary>The slope of the line through (X1, Y1) and (X2, Y2).</summary>
    Public Function GetSlope(Y1 As Decimal, Y2 As Decimal, X1 As Decimal, X2 As Decimal) As Decimal
        Return (Y2 - Y1) / (X2 - X1)
    End Function

    ''' <summary>The y of the line with slope M through (0, B) at X.</summary>
    Public Function GetYIntercept(M As Decimal, X As Decimal, B As Decimal) As Decimal
        Return M * X + B
    End Function

    ''' <summary>Turns a per-bar value into a per-unit value (a move per bar of 5 minutes is a fifth of it per minute).</summary>
    Public Function ConvertUnits(Value As Double, Interval As HistQuoteDataBaseRequest.EnumBarInterval, Unit As EnumMarketCycleUnit) As Double
        ' Minute is the one market cycle unit.
        Dim BarMinutes = TimeSpan.FromTicks(HistoricalDataPointChain.IntervalToTicks(Interval)).TotalMinutes
        If BarMinutes <= 0 Then Return Value
        Return Value / BarMinutes
    End Function

    ''' <summary>An enum member as a title: underscores become spaces ("__20" reads "20").</summary>
    Public Function EnumToTitle(e As Object) As String
        If e Is Nothing Then Return ""
        Return String.Join(" ", e.ToString.Split({"_"c}, StringSplitOptions.RemoveEmptyEntries))
    End Function

    ''' <summary>Fills a drop-down with the titles of an enum's members.</summary>
    Public Sub PopulateDrop(c As System.Windows.Controls.ItemsControl, EnumType As Type)
        c.Items.Clear()
        For Each n In [Enum].GetNames(EnumType)
            c.Items.Add(EnumToTitle(n))
        Next
    End Sub

    ''' <summary>Fits a line through (Item2, Item1) points: Item1 the value, Item2 its x (time).</summary>
    Public Function SimpleRegressionFit(Points As List(Of Tuple(Of Double, Double))) As SimpleRegressionResult
        Return New SimpleRegressionResult(MathNet.Numerics.LinearRegression.SimpleRegression.Fit(
                                          Points.Select(Function(p) p.Item2).ToArray, Points.Select(Function(p) p.Item1).ToArray))
    End Function

    ''' <summary>Fits a line through the candles' price points against their position.</summary>
    Public Function SimpleRegressionFit(Candles As List(Of HistoricalDataPoint), Type As HistoricalDataPoint.EnumPricePointType) As SimpleRegressionResult
        Return SimpleRegressionFit(Candles.Select(Function(c, i) New Tuple(Of Double, Double)(c.GetPricePointValue(Type), i)).ToList)
    End Function


    ''' <summary>
    ''' A table of comma separated text: one row a line, fields in double quotes may hold commas
    ''' (a doubled quote is a quote). With HasHeader the first line names the columns.
    ''' </summary>
    Public Function CSVToDataTable(Csv As String, HasHeader As Boolean) As System.Data.DataTable
        Dim t As New System.Data.DataTable
        Dim lines = Csv.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
        For n = 0 To lines.Length - 1
            Dim fields As New List(Of String)
            Dim f As New Text.StringBuilder, quoted = False, line = lines(n)
            For i = 0 To line.Length - 1
                Dim c = line(i)
                If c = """"c AndAlso quoted AndAlso i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                    f.Append(c) : i += 1
                ElseIf c = """"c Then
                    quoted = Not quoted
                ElseIf c = ","c AndAlso Not quoted Then
                    fields.Add(f.ToString) : f.Clear()
                Else
                    f.Append(c)
                End If
            Next
            fields.Add(f.ToString)
            If n = 0 Then
                For k = 0 To fields.Count - 1
                    t.Columns.Add(If(HasHeader AndAlso fields(k) <> "" AndAlso Not t.Columns.Contains(fields(k)), fields(k), "Column" & (k + 1)))
                Next
                If HasHeader Then Continue For
            End If
            While t.Columns.Count < fields.Count
                t.Columns.Add("Column" & (t.Columns.Count + 1))
            End While
            t.Rows.Add(fields.ToArray)
        Next
        Return t
    End Function

#End Region

#Region " Candles "

    Public Function GetPrice(q As Abstracts.Quote, Type As Abstracts.CommonShared.EnumQuotePriceType) As Decimal
        Return q.GetPriceFromPriceType(Type)
    End Function

    ''' <summary>The candle closes above Level after the one before closed at or below it.</summary>
    Public Function CrossesAbove(Previous As HistoricalDataPoint, Current As HistoricalDataPoint, Level As Decimal) As Boolean
        Return CrossesAbove(CDec(Previous.Close), CDec(Current.Close), Level)
    End Function

    Public Function CrossesBelow(Previous As HistoricalDataPoint, Current As HistoricalDataPoint, Level As Decimal) As Boolean
        Return CrossesBelow(CDec(Previous.Close), CDec(Current.Close), Level)
    End Function

    Public Function CrossesAbove(Previous As Decimal, Current As Decimal, Level As Decimal) As Boolean
        Return Previous <= Level AndAlso Current > Level
    End Function

    Public Function CrossesBelow(Previous As Decimal, Current As Decimal, Level As Decimal) As Boolean
        Return Previous >= Level AndAlso Current < Level
    End Function

    ''' <summary>The middle candle's high is above both neighbours' highs.</summary>
    Public Function IsHigh(Previous As HistoricalDataPoint, Current As HistoricalDataPoint, [Next] As HistoricalDataPoint) As Boolean
        Return Current.High > Previous.High AndAlso Current.High > [Next].High
    End Function

    Public Function IsLow(Previous As HistoricalDataPoint, Current As HistoricalDataPoint, [Next] As HistoricalDataPoint) As Boolean
        Return Current.Low < Previous.Low AndAlso Current.Low < [Next].Low
    End Function

    ''' <summary>
    ''' Whether the candle in the middle of the pattern that ends at Index is a swing point: its
    ''' high (low) passes its neighbours', one on each side for the simple pattern and two on each side
    ''' for the others. High and Low are the middle candle's.
    ''' </summary>
    Public Function IsPivot(Candles As List(Of HistoricalDataPoint), Index As Integer, Search As SwingPoint.EnumSwingPointSearchType) As SwingPointResult
        Dim w = If(Search = SwingPoint.EnumSwingPointSearchType.Simple_3_Point_Pattern, 1, 2)
        Dim r As New SwingPointResult With {.FinalPointIndex = Index, .MidPointIndex = Index - w, .InitialIndex = Index - 2 * w}
        If r.InitialIndex < 0 OrElse Index >= Candles.Count Then Return r
        Dim m = Candles(r.MidPointIndex)
        Dim high = True, low = True
        For k = 1 To w
            high = high AndAlso IsHigh(Candles(r.MidPointIndex - k), m, Candles(r.MidPointIndex + k))
            low = low AndAlso IsLow(Candles(r.MidPointIndex - k), m, Candles(r.MidPointIndex + k))
        Next
        r.High = CDec(m.High) : r.Low = CDec(m.Low)
        If high OrElse low Then
            r.IsPivot = True
            r.DataPoint = New SwingPoint(m, If(high, SwingPoint.EnumSwingPointType.Swing_High_Point, SwingPoint.EnumSwingPointType.Swing_Low_Point))
        End If
        Return r
    End Function

    ''' <summary>The swing points of the candles (see IsPivot), highs, lows or both.</summary>
    Public Function GetPivots(Candles As List(Of HistoricalDataPoint), Search As SwingPoint.EnumSwingPointSearchType, Filter As SwingPoint.EnumSwingPointSearchFilter) As List(Of SwingPoint)
        Dim r As New List(Of SwingPoint)
        For i = 0 To Candles.Count - 1
            Dim p = IsPivot(Candles, i, Search)
            If Not p.IsPivot Then Continue For
            If p.DataPoint.IsHighPoint AndAlso Filter = SwingPoint.EnumSwingPointSearchFilter.Low_Point Then Continue For
            If p.DataPoint.IsLowPoint AndAlso Filter = SwingPoint.EnumSwingPointSearchFilter.High_Point Then Continue For
            r.Add(p.DataPoint)
        Next
        Return r
    End Function

    ''' <summary>The move from one candle's price point to the next one's.</summary>
    Public Function GetMomentumResult(Previous As HistoricalDataPoint, PreviousType As HistoricalDataPoint.EnumPricePointType,
                                      Current As HistoricalDataPoint, CurrentType As HistoricalDataPoint.EnumPricePointType) As MomentumResult
        Dim a = Previous.GetPricePointValue(PreviousType), b = Current.GetPricePointValue(CurrentType)
        Return New MomentumResult With {.Momentum = CDec(b - a),
            .Type = If(b > a, BullBearBehavior3Options.Bullish, If(b < a, BullBearBehavior3Options.Bearish, BullBearBehavior3Options.Neutral))}
    End Function

    ''' <summary>An intraday level from the quote alone; 0 (unavailable) for levels the quote does not hold.</summary>
    Public Function GetIntradayMetric(Metric As EnumIntradayMetrics, q As Abstracts.Quote) As Decimal
        Return GetIntradayMetric(Metric, Nothing, q)
    End Function

    ''' <summary>An intraday level: open, high, low or midpoint of the candles, else of the quote; the previous close from the quote.</summary>
    Public Function GetIntradayMetric(Metric As EnumIntradayMetrics, Candles As List(Of HistoricalDataPoint), q As Abstracts.Quote) As Decimal
        Dim has = Candles IsNot Nothing AndAlso Candles.Any
        Select Case Metric
            Case EnumIntradayMetrics.Open
                Return If(has, CDec(Candles.First.Open), q.open)
            Case EnumIntradayMetrics.Previous_Close
                Return q.prevClose
            Case EnumIntradayMetrics.High
                Return If(has, CDec(Candles.Max(Function(c) c.High)), 0D)
            Case EnumIntradayMetrics.Low
                Return If(has, CDec(Candles.Min(Function(c) c.Low)), 0D)
            Case Else
                Return If(has, CDec((Candles.Max(Function(c) c.High) + Candles.Min(Function(c) c.Low)) / 2), q.mid)
        End Select
    End Function

    ''' <summary>The offset of Price by Value in Unit; ATR units are multiples of ATR.</summary>
    Public Function GetOffsetPriceAdvanced(Price As Decimal, Value As Decimal, Unit As EnumAmountUnitAdvanced, q As Abstracts.Quote, ATR As Decimal) As Decimal
        Select Case Unit
            Case EnumAmountUnitAdvanced.ATR, EnumAmountUnitAdvanced.AverageTrueRange_Dollar
                Return Value * ATR
            Case Else
                Return Abstracts.MarketMath.GetOffsetPrice(Price, Value, CType(Unit, EnumAmountUnit), q)
        End Select
    End Function

#End Region

#Region " Windows and true ranges "

    ''' <summary>Candles a window selection needs: its size plus its shift.</summary>
    Public Function GetSelectionTotalIntervalSpan(e As Interfaces.IHistoricalDataWindowSelection) As Integer
        Return e.Selection_Window_Size + e.Selection_Shift
    End Function

    ''' <summary>
    ''' The window of Selection_Window_Size items that ends Selection_Shift items before Index
    ''' (Index included at shift 0). With UseWindowSize False it runs from the first item. A window
    ''' cut short by the start of the data is kept, unless the input requires all its candles.
    ''' </summary>
    Private Function Window(Of T)(e As Interfaces.IHistoricalDataWindowSelection, Items As List(Of T), Index As Integer, UseWindowSize As Boolean) As List(Of T)
        Dim last = Math.Min(Index - e.Selection_Shift, Items.Count - 1)
        If last < 0 Then Return New List(Of T)
        Dim first = If(UseWindowSize, last - e.Selection_Window_Size + 1, 0)
        If first < 0 Then
            Dim all = TryCast(e, Interfaces.IHistoricalDataWindowSelectionWithAllRequiredOption)
            If all IsNot Nothing AndAlso all.Selection_Window_All_Candles_Required Then Return New List(Of T)
            first = 0
        End If
        Return Items.GetRange(first, last - first + 1)
    End Function

    Public Function GetSelectionData(e As Interfaces.IHistoricalDataWindowSelection, h As HistoricalDataPointChain, Index As Integer, Optional UseWindowSize As Boolean = True) As List(Of HistoricalDataPoint)
        Return Window(e, h.Data, Index, UseWindowSize)
    End Function

    Public Function GetSelectionData(e As Interfaces.IHistoricalDataWindowSelection, h As TechnicalDataChain, Index As Integer, Optional UseWindowSize As Boolean = True) As List(Of TechnicalOutputItem)
        Return Window(e, h.Data, Index, UseWindowSize)
    End Function

    Public Function GetSelectionData(e As Interfaces.IHistoricalDataWindowSelection, h As SignalOutput, Index As Integer, Optional UseWindowSize As Boolean = True) As List(Of SignalOutputItem)
        Return Window(e, h.Data, Index, UseWindowSize)
    End Function

    ''' <summary>True range types that measure a candle alone, without the one before it.</summary>
    Public Function RequiresCurrentCandleOnly(Type As HistoricalDataPoint.EnumTrueRangeType) As Boolean
        Return Type = HistoricalDataPoint.EnumTrueRangeType.Peaks OrElse Type = HistoricalDataPoint.EnumTrueRangeType.Custom
    End Function

    ''' <summary>
    ''' The true range of each candle of the selection against the candle before it (the first
    ''' against itself); the last (current) candle only when IncludeCurrentCandle.
    ''' </summary>
    Public Function GetATRValues(Type As HistoricalDataPoint.EnumTrueRangeType, Candles As List(Of HistoricalDataPoint), IncludeCurrentCandle As Boolean) As List(Of Double)
        Dim r As New List(Of Double)
        If Candles Is Nothing Then Return r
        Dim n = If(IncludeCurrentCandle, Candles.Count, Candles.Count - 1)
        For i = 0 To n - 1
            r.Add(Candles(i).GetTrueRange(If(i = 0, Nothing, Candles(i - 1)), Type))
        Next
        Return r
    End Function

    ''' <summary>
    ''' A size from ATR settings: the absolute size for Absolute_Size and Use_Static_Value, else the
    ''' mean true range of the chain times the factor, held between Minimum and Maximum (0: no bound).
    ''' </summary>
    Friend Function GetATR(e As A.ATRBasedConstraintSettings, h As HistoricalDataPointChain) As Decimal
        Select Case e.Selection_Method
            Case EnumATRBasedContraintSelection.Absolute_Size, EnumATRBasedContraintSelection.Use_Static_Value
                Return e.Absolute_Size
        End Select
        Dim atr = CDec(CalcAverage(GetATRValues(e.ATR_Type, h.Data, True), EnumMathAverageType.Sma)) * e.Average_True_Range_Factor
        Return Constrain(atr, e.Minimum, e.Maximum, False)
    End Function

    ''' <summary>The brick size of a Renko input.</summary>
    Public Function GetATR(e As RenkoBaseInput, h As HistoricalDataPointChain) As Decimal
        Return GetATR(New A.ATRBasedConstraintSettings With {.Selection_Method = e.Brick_Size_Selection_Method, .Absolute_Size = e.Absolute_Brick_Size, .ATR_Type = e.ATR_Type,
                      .Average_True_Range_Factor = e.Average_True_Range_Factor, .Minimum = e.Minimum_Brick_Size, .Maximum = e.Maximum_Brick_Size}, h)
    End Function

#End Region

#Region " Technical lines "

    ''' <summary>
    ''' Loads Length values computed by TA-Lib: Values(i) belongs to the candle BeginIndex + i,
    ''' moved Offset bars in time and VerticalOffset in price.
    ''' </summary>
    Public Sub LoadTechnicalData(t As TechnicalDataChain, h As HistoricalDataPointChain, BeginIndex As Integer, Length As Integer, Values As Double(),
                                 Offset As Decimal, Interval As HistQuoteDataBaseRequest.EnumBarInterval, Optional VerticalOffset As Decimal = 0)
        Dim shift = CLng(HistoricalDataPointChain.IntervalToTicks(Interval) * Offset)
        Dim n = Math.Min(Math.Min(Length, Values.Length), h.Data.Count - BeginIndex)
        For i = 0 To n - 1
            t.Data.Add(New TechnicalOutputItem(Values(i) + VerticalOffset, h.Data(BeginIndex + i).Date.AddTicks(shift)))
        Next
    End Sub

    ''' <summary>
    ''' Loads a TA-Lib pattern result: each non-zero value marks the candle BeginIndex + i + Offset,
    ''' bullish when positive.
    ''' </summary>
    Public Sub LoadData(o As CandleStickPatternOutput, h As HistoricalDataPointChain, BeginIndex As Integer, Length As Integer, Values As Integer(), Offset As Integer)
        For i = 0 To Math.Min(Length, Values.Length) - 1
            Dim k = BeginIndex + i + Offset
            If Values(i) <> 0 AndAlso k >= 0 AndAlso k < h.Data.Count Then
                o.Data.Add(New CandleStickPatternOutputItem(h.Data(k)) With {
                           .SignalType = If(Values(i) > 0, SignalOutputItem.EnumSignalType.Buy, SignalOutputItem.EnumSignalType.Sell)})
            End If
        Next
    End Sub

    ''' <summary>Moves every value Offset bars in time.</summary>
    Public Sub ShiftDataValue(t As TechnicalDataChain, Offset As Decimal, Interval As HistQuoteDataBaseRequest.EnumBarInterval)
        Dim shift = CLng(HistoricalDataPointChain.IntervalToTicks(Interval) * Offset)
        t.Data.ForEach(Sub(v) v.Date = v.Date.AddTicks(shift))
    End Sub

    ''' <summary>Rescales the values to percent of their own range (0 at the lowest, 100 at the highest).</summary>
    Public Sub NormalizeDataValuesToHighLowPCT(t As TechnicalDataChain, High As Decimal, Low As Decimal)
        If Not t.Data.Any Then Return
        Dim max = t.Data.Max(Function(v) v.Value), min = t.Data.Min(Function(v) v.Value)
        t.Data.ForEach(Sub(v) v.Value = If(max = min, 0, (v.Value - min) / (max - min) * 100))
    End Sub

    ''' <summary>Rescales the values onto the price range Low..High.</summary>
    Public Sub NormalizeDataValuesToFixedReal(t As TechnicalDataChain, High As Decimal, Low As Decimal)
        NormalizeDataValuesToHighLowPCT(t, High, Low)
        t.Data.ForEach(Sub(v) v.Value = Low + (High - Low) * v.Value / 100)
    End Sub

    ''' <summary>The argument array of a TA-Lib function of a series and a volume series (Obv).</summary>
    Public Function GetTechnicalInputsAndOuputParameterArray(e As Interfaces.ISupportInternalTechnicalInputsAndOuput) As Object()
        Return New Object() {e.In_StartIndex, e.In_EndIndex, e.In_CloseValues, e.In_VolumeValues, e.Out_BeginIndex, e.Out_ValuesLength, e.Out_ReturnValues}
    End Function

    ''' <summary>
    ''' Runs the TA-Lib average named by m over Values; the result lands in e's Out_ members.
    ''' </summary>
    Public Function GetMovingAverageListData(e As Interfaces.ISupportInternalTechnicalInputsAndOuput, Period As Integer, m As MovingAverageList, Values As List(Of Double)) As TicTacTec.TA.Library.Core.RetCode
        e.In_CloseValues = Values.ToArray
        e.In_StartIndex = 0
        e.In_EndIndex = Values.Count - 1
        e.Out_ReturnValues = New Double(Values.Count - 1) {}
        e.OutputData = New Object() {e.In_StartIndex, e.In_EndIndex, e.In_CloseValues, Period, 0, 0, e.Out_ReturnValues}
        Dim rc As TicTacTec.TA.Library.Core.RetCode = CInt(GetType(TicTacTec.TA.Library.Core).InvokeMember(m.ToString,
            BindingFlags.Static Or BindingFlags.Public Or BindingFlags.InvokeMethod, Nothing, Nothing, e.OutputData))
        e.Out_BeginIndex = CInt(e.OutputData(4))
        e.Out_ValuesLength = CInt(e.OutputData(5))
        Return rc
    End Function

    ''' <summary>Every moving average but VWAP and the Kalman filter takes a period.</summary>
    Public Function MovingAverageRequiresPeriod(m As MovingAverageListPlus) As Boolean
        Return m <> MovingAverageListPlus.VWAP AndAlso m <> MovingAverageListPlus.Kalman_Filter
    End Function

    Public Function GetMovingAverageLine(e As LocalSignalInputBase, h As HistoricalDataPointChain, m As MovingAverageListPlus) As TechnicalOutput
        If m = MovingAverageListPlus.Kalman_Filter Then Return GetKalmanLine(e, h)
        Return GenericIndicatorLoaderWma.GetMovingAverageLine(e, h, CType(m, MovingAverageList))
    End Function

    Public Function GetMovingAverageLine(e As LocalTechnicalBaseWithInputOutPuts, h As HistoricalDataPointChain, m As MovingAverageListPlus) As TechnicalOutput
        If m = MovingAverageListPlus.Kalman_Filter Then Return GetKalmanLine(e, h)
        Return GenericIndicatorLoaderWma.GetMovingAverageLine(e, h, CType(m, MovingAverageList))
    End Function

    ''' <summary>The Kalman filter line with the input's variances (ISupportMovingAveragePlus), else the filter's defaults.</summary>
    Private Function GetKalmanLine(e As Object, h As HistoricalDataPointChain) As TechnicalOutput
        Dim k As New KalmanFilterLineIndicatorInput
        Dim p = TryCast(e, ISupportMovingAveragePlus)
        If p IsNot Nothing Then
            k.PriceType = p.PriceType
            k.Min_Position_Variance = p.Min_Position_Variance
            k.Min_Velocity_Variance = p.Min_Velocity_Variance
            k.Min_Gain_Variance = p.Min_Gain_Variance
            k.Use_Prediction = p.Use_Prediction
        End If
        Return KalmanFilterLineIndicator.GetKalmanFilterLine(k, h.Data)
    End Function

    ''' <summary>
    ''' Buy where the fast line crosses above the slow one, sell where it crosses below, over the
    ''' dates both lines hold; each signal is dated Offset bars before its crossing.
    ''' </summary>
    <Extension()>
    Public Function ToPairCrossingBuySellSignals(Fast As TechnicalDataChain, Slow As TechnicalDataChain, Offset As Decimal, Interval As HistQuoteDataBaseRequest.EnumBarInterval) As SignalOutput
        Dim r As New SignalOutput
        Dim shift = CLng(HistoricalDataPointChain.IntervalToTicks(Interval) * Offset)
        Dim slowByDate As New Dictionary(Of Date, Double)
        Slow.Data.ForEach(Sub(v) slowByDate(v.Date) = v.Value)
        Dim prevDiff As Double? = Nothing
        For Each f In Fast.Data
            Dim s As Double
            If Not slowByDate.TryGetValue(f.Date, s) Then Continue For
            Dim diff = f.Value - s
            If prevDiff.HasValue Then
                If prevDiff.Value <= 0 AndAlso diff > 0 Then r.Add(New SignalOutputItem(CDec(f.Value), f.Date.AddTicks(-shift), SignalOutputItem.EnumSignalType.Buy))
                If prevDiff.Value >= 0 AndAlso diff < 0 Then r.Add(New SignalOutputItem(CDec(f.Value), f.Date.AddTicks(-shift), SignalOutputItem.EnumSignalType.Sell))
            End If
            prevDiff = diff
        Next
        Return r
    End Function

    ''' <summary>Signals at the turns of a technical's first line: sell at a peak, buy at a trough.</summary>
    Public Function GenerateSwingPointSignals(t As TechnicalOutput) As SignalOutput
        Dim r As New SignalOutput
        r.Errors.Add(t.Errors)
        If Not t.Data.Any Then Return r
        Dim d = t.Data(0).Data
        For i = 1 To d.Count - 2
            If d(i).Value > d(i - 1).Value AndAlso d(i).Value >= d(i + 1).Value Then
                r.Add(New SignalOutputItem(CDec(d(i).Value), d(i).Date, SignalOutputItem.EnumSignalType.Sell))
            ElseIf d(i).Value < d(i - 1).Value AndAlso d(i).Value <= d(i + 1).Value Then
                r.Add(New SignalOutputItem(CDec(d(i).Value), d(i).Date, SignalOutputItem.EnumSignalType.Buy))
            End If
        Next
        Return r
    End Function

#End Region

#Region " Signals "

    ''' <summary>Keeps buys and sells alternating: a signal that repeats the one before it is dropped.</summary>
    Public Sub NormalizeBuySellData(l As List(Of SignalOutputItem))
        Dim last As SignalOutputItem.EnumSignalType? = Nothing
        l.RemoveAll(Function(s)
                        If s.SignalType <> SignalOutputItem.EnumSignalType.Buy AndAlso s.SignalType <> SignalOutputItem.EnumSignalType.Sell Then Return False
                        If last.HasValue AndAlso last.Value = s.SignalType Then Return True
                        last = s.SignalType
                        Return False
                    End Function)
    End Sub

    ''' <summary>Keeps the signals the filter includes (buys only, sells only, or all).</summary>
    Public Sub FilterBuySellData(l As List(Of SignalOutputItem), Include As SignalOutputItem.BuySellInclusionFilter)
        l.RemoveAll(Function(s) Not s.IsIncluded(Include))
    End Sub

    ''' <summary>Buys become sells and sells buys.</summary>
    Public Sub InvertSignals(l As List(Of SignalOutputItem))
        For Each s In l
            If s.SignalType = SignalOutputItem.EnumSignalType.Buy Then
                s.SignalType = SignalOutputItem.EnumSignalType.Sell
            ElseIf s.SignalType = SignalOutputItem.EnumSignalType.Sell Then
                s.SignalType = SignalOutputItem.EnumSignalType.Buy
            End If
        Next
    End Sub

#End Region

#Region " Points "

    ''' <summary>Candles as points (x their time, y the price point), normalised.</summary>
    Public Function NormalizeFromDataPoint(Candles As List(Of HistoricalDataPoint), Type As HistoricalDataPoint.EnumPricePointType, NormalizeX As Boolean) As NormalizationResult
        Return NormalizeFromDataPoint(Candles.Select(Function(c) New garleDorPoint(c, Type)).ToList, NormalizeX)
    End Function

    ''' <summary>
    ''' Copies of the points with y scaled onto 0..1 of its range (x too when NormalizeX); the
    ''' ranges are kept for DeNormalizeListOfgarleDorPoint.
    ''' </summary>
    Public Function NormalizeFromDataPoint(Points As List(Of garleDorPoint), NormalizeX As Boolean) As NormalizationResult
        Dim r As New NormalizationResult
        If Not Points.Any Then Return r
        r.MaxY = Points.Max(Function(p) p.Y) : r.MinY = Points.Min(Function(p) p.Y)
        If NormalizeX Then r.MaxX = Points.Max(Function(p) p.X) : r.MinX = Points.Min(Function(p) p.X)
        For Each p In Points
            r.Points.Add(New garleDorPoint With {.X = If(NormalizeX, Scale(p.X, r.MinX, r.MaxX), p.X), .Y = Scale(p.Y, r.MinY, r.MaxY),
                         .[Date] = p.Date, .Angle = p.Angle, .Length = p.Length})
        Next
        Return r
    End Function

    Private Function Scale(v As Double, Min As Double, Max As Double) As Double
        Return If(Max = Min, 0, (v - Min) / (Max - Min))
    End Function

    ''' <summary>Puts normalised points back onto the ranges they were taken from.</summary>
    Public Sub DeNormalizeListOfgarleDorPoint(r As NormalizationResult)
        For Each p In r.Points
            p.Y = r.MinY + p.Y * (r.MaxY - r.MinY)
            If r.MaxX <> r.MinX Then p.X = r.MinX + p.X * (r.MaxX - r.MinX)
        Next
    End Sub

#End Region

#Region " Add-ins of this pack "

    ''' <summary>An instance of a class of the assembly by full name; Nothing when there is none.</summary>
    Public Function LoadAddin(Asm As Assembly, FullName As String) As Object
        Try
            Return Asm.CreateInstance(FullName)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>The add-in an entry names, told its entry when it generates several.</summary>
    Public Function LoadAddin(Info As AddinClassInfo) As Object
        Dim o = LoadAddin(Assembly.GetExecutingAssembly, Info.FullNameSpaceClassName)
        If TypeOf o Is Interfaces.IGenerateMulitpleAddins Then CType(o, Interfaces.IGenerateMulitpleAddins).InitiateAddinInfo(Info)
        Return o
    End Function

    ''' <summary>
    ''' The entries of this pack's add-ins that derive from one of the types: one per class, or
    ''' the generated ones of a class that generates several.
    ''' </summary>
    Public Function LoadAddins(e As InputSuperBase, Types As List(Of Type)) As List(Of AddinClassInfo)
        Dim r As New List(Of AddinClassInfo)
        Dim asm = Assembly.GetExecutingAssembly
        For Each t In asm.GetTypes.Where(Function(x) x.IsClass AndAlso x.IsPublic AndAlso Not x.IsAbstract AndAlso Types.Any(Function(b) b.IsAssignableFrom(x)))
            Dim o = TryCast(LoadAddin(asm, t.FullName), Interfaces.IAddinClassInfo)
            If o Is Nothing OrElse o.AddinInfo Is Nothing Then Continue For
            Dim infos As New List(Of AddinClassInfo)
            If TypeOf o Is Interfaces.IGenerateMulitpleAddins Then
                infos.AddRange(CType(o, Interfaces.IGenerateMulitpleAddins).GetDynamicAddinList)
            Else
                infos.Add(o.AddinInfo)
            End If
            For Each i In infos
                i.FullNameSpaceClassName = t.FullName
                r.Add(i)
            Next
        Next
        Return r
    End Function

    ''' <summary>A new input of the type the add-in's GetData takes.</summary>
    Public Function GetAddinInputObject(Info As AddinClassInfo) As InputSuperBase
        Dim o = LoadAddin(Info)
        If o Is Nothing Then Return Nothing
        For Each m In o.GetType.GetMethods(BindingFlags.Public Or BindingFlags.Instance).Where(Function(x) x.Name = "GetData")
            Dim p = m.GetParameters
            If p.Length = 1 AndAlso GetType(InputSuperBase).IsAssignableFrom(p(0).ParameterType) AndAlso GetType(OutputBase).IsAssignableFrom(m.ReturnType) Then
                Return CType(Activator.CreateInstance(p(0).ParameterType), InputSuperBase)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The generic TA-Lib entries of this pack whose type is AddinType, each with its loader's
    ''' name (GenericIndicatorLoader&lt;name&gt;), which with the entry's Tag keys it as "name.Tag".
    ''' </summary>
    Public Function GetAllAddins(AddinType As AddinClassInfo.EnumAddinType) As List(Of KeyValuePair(Of AddinClassInfo, String))
        Const Prefix = "GenericIndicatorLoader"
        Dim r As New List(Of KeyValuePair(Of AddinClassInfo, String))
        For Each t In Assembly.GetExecutingAssembly.GetTypes.Where(Function(x) x.Name.StartsWith(Prefix) AndAlso GetType(GenericTechnicalLoader).IsAssignableFrom(x) AndAlso Not x.IsAbstract)
            Dim name = t.Name.Substring(Prefix.Length)
            Dim loader = CType(Activator.CreateInstance(t), GenericTechnicalLoader)
            Try
                For Each i In GenericTechnicalLoader.GetDynamicAddinListShared(loader.AddinInfo, name, AddinType)
                    i.FullNameSpaceClassName = t.FullName
                    r.Add(New KeyValuePair(Of AddinClassInfo, String)(i, name))
                Next
            Catch ex As Exception
                ' A loader without a catalog of that name lists nothing.
            End Try
        Next
        Return r
    End Function

    Public Function GetAllGenericAddins() As List(Of KeyValuePair(Of AddinClassInfo, String))
        Return GetAllAddins(AddinClassInfo.EnumAddinType.Customer)
    End Function

    ''' <summary>
    ''' Runs the generic indicator keyed "name.Tag" with e's settings and Period; an empty output
    ''' when it can't be run.
    ''' </summary>
    Public Function GetDataFromAddin(e As Object, Period As Integer, AddinKey As String) As TechnicalOutput
        Try
            Dim k = AddinKey.Split("."c)
            Dim loader = LoadAddin(Assembly.GetExecutingAssembly, "garleDor.GenericIndicatorLoader" & k(0))
            Dim input = LoadAddin(Assembly.GetExecutingAssembly, "garleDor.GenericIndicatorInput" & k(0))
            If loader Is Nothing OrElse input Is Nothing Then Return New TechnicalOutput
            CType(loader, GenericTechnicalLoader).AddinInfo.Tag = k(1)
            e.Period = Period
            input.CopyFrom(e)
            input.ConnectFrom(e)
            Dim result As TechnicalOutput = loader.GetData(input)
            If result IsNot Nothing Then Return result
        Catch ex As Exception
        End Try
        Return New TechnicalOutput
    End Function

    ''' <summary>The data form's picture of an input: its icon from this pack's resources, with the add-in's description.</summary>
    Public Function GetImageDisplayDetailsPerForm(Info As AddinClassInfo, e As InputSuperBase) As ImageDisplayDetails
        Dim r As New ImageDisplayDetails With {.Key = If(Info?.UniqueGUID, e.GetType.Name), .ToolTip = Info?.Description}
        r.ImageSourceMode = ImageDisplayDetails.EnumImageSourceMode.Resource
        Dim icon = e.GetIconName(Info)
        If Not icon.EndsWith(".png", StringComparison.OrdinalIgnoreCase) Then icon &= ".png"
        r.ImagePath = $"pack://application:,,,/{Assembly.GetExecutingAssembly.GetName.Name};component/Resources/Graphics/{icon}"
        Return r
    End Function

#End Region

End Module
