' Three signal add-ins (Renko pattern, MACD Flex, Fisher Transform crosses) are defined here,
' along with their input classes and a small holder for a momentum result. Each GetData follows
' the same path. It validates the input and loads price bars through the connection carried by the
' input. It then builds a separate indicator input that copies the caller's settings and
' connection, and computes the indicator. Indicator values are turned into buy or sell items,
' priced at the matching bar's low for buys and high for sells. On the success path, the items are
' handed to the base class Process together with the original input. The Renko and MACD paths
' clear the indicator input's connection once results are in hand.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Data

#Region "Signals"

#Region "RenkoLine Signal"

''' <summary>
'''     Buy / sell signals based on Renko line brick patterns
''' </summary>
''' <remarks>
''' </remarks>
<Serializable>
Public NotInheritable Class Renko
    Inherits LocalSignalBase

#Region "Addin Info"

    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            ' A new descriptor object is built on every read rather than cached.
            Return New AddinClassInfo With {
                .Title = "[i] Renko Line Signal",
                .Description = "Signals buy or sell based on Renko brick size and other parameters. Search the term 'Renko' for details.",
                .UniqueGUID = "2E4E4F0C-9DE1-44C8-AB4F-7C7D0B4B7826",
                .AddinType = AddinClassInfo.EnumAddinType.Signals,
                .Released = New Date(2013, 7, 11),
                .QuickInfoURL = "http://www.vendor.example/datawarehouse/help/manual/signals/20_Renko_Line_Signal.htm"
            }
        End Get
    End Property

#End Region

#Region "Addin RenkoLine"

    ''' <summary>
    '''     Get Signals
    ''' </summary>
    ''' <param name="e">Input</param>
    ''' <returns></returns>
    Public Function GetData(ByVal e As RenkoInput) As SignalOutput
        Dim output As New SignalOutput
        ' Validation failure returns early with the input's own errors. If the input reported
        ' none, a generic message is added, so a rejected input never comes back without an error.
        If Not e.IsValid Then
            output.Errors.Clear()
            output.Errors.Add(e.Errors)
            If Not output.Errors.HasErrors Then
                output.Errors.Add("Check input")
            End If

            Return output
        End If

        ' Price bars for the input are fetched through its connection. Signal prices are later
        ' looked up in this list by date.
        Dim data = e.garleDor.Data.OHLC(e)
        Dim dataCount As Integer = data.Data.Count

        'do they have all the patterns
        If dataCount <= 0 OrElse Not e.HasPatterns Then
            ' Reached when no bars came back or the input has no patterns. No signals are produced
            ' in this case.
            output.Errors.Add("Data not ready!")
        Else
            ' With exactly one bar, nothing is computed and the output is returned empty without
            ' an error.
            If dataCount <= 1 Then
            Else
                'We need renko indicator data in directional mode
                'Case 1 Patterns
                Dim indicatorInput As New RenkoLineIndicatorInput()
                ' The indicator input takes the caller's settings and connection so it reads the
                ' same source. Directional data is then switched on, because the patterns are
                ' matched against those directional values.
                indicatorInput.CopyFrom(e)
                indicatorInput.ConnectFrom(e)
                'is it in directional mode
                indicatorInput.IncludeRenkoDirectionalData = True
                Dim results As TechnicalOutput = RenkoLineIndicator.GetDataShared(indicatorInput)
                ' This detaches the connection from indicatorInput once the results are in hand; indicatorInput is
                ' not used afterwards.
                indicatorInput.garleDor = Nothing
                ' The second chain of the indicator output is the series matched against the
                ' patterns. It has one item per brick, each carrying a value and a date.
                Dim renkoData As TechnicalDataChain = results.Data(1)

                Dim buyPattern As String = e.GetBuyPattern
                Dim sellPattern As String = e.GetSellPattern

                ' The comparison result is kept as text and converted back to Boolean by the If
                ' tests below. An unset pattern turns off that side entirely.
                Dim canBuy As String = CStr(buyPattern <> Nothing)
                Dim canSell As String = CStr(sellPattern <> Nothing)

                Dim buyPatterns() As String = Nothing
                Dim sellPatterns() As String = Nothing
                If canBuy Then
                    ' Patterns are comma-separated, oldest value first. For example, "1,1,-1"
                    ' requires those three values, in that order, ending at the checked brick.
                    buyPatterns = buyPattern.Split(CChar(","))
                End If
                If canSell Then
                    sellPatterns = sellPattern.Split(CChar(","))
                End If

                ' Look_Back sets the distance between the end of a matched pattern and the brick
                ' that receives the signal.
                Dim lookBack As Integer = e.Look_Back
                For i As Integer = 0 To renkoData.Data.Count - 1
                    ' Buy and sell patterns are tested independently, so one brick can receive
                    ' both a buy and a sell signal.
                    If canBuy Then Check(data, output, renkoData, buyPatterns, SignalOutputItem.EnumSignalType.BuySignal, i, lookBack)
                    If canSell Then Check(data, output, renkoData, sellPatterns, SignalOutputItem.EnumSignalType.SellSignal, i, lookBack)
                Next

                ' Reached only when more than one bar was loaded, so Process is skipped on the
                ' empty and error paths above.
                Process(output, e)

            End If
        End If

        data = Nothing
        Return output

    End Function

    ''' <summary>
    ''' Tests whether the pattern ends lookBack bricks before the brick at index. If it does, one
    ''' signal is added, dated at the brick at index and priced from the bar with the same date.
    ''' </summary>
    Private Sub Check(ByVal data As HistoricalDataPointChain, ByVal output As SignalOutput, ByVal renkoData As TechnicalDataChain, patterns() As String, ByVal signalType As SignalOutputItem.EnumSignalType, ByVal index As Integer, ByVal lkb As Integer)


        ' Worked example: index 7 and lkb 2 give checkIndex 5. With three pattern entries, the
        ' window is bricks 3, 4 and 5 (Skip 3, Take 3), and the signal goes on brick 7.
        Dim checkIndex As Integer = index - lkb
        If checkIndex < 0 Then Exit Sub
        Dim trend As TechnicalOutputItem = Nothing
        If checkIndex >= renkoData.Data.Count Then Exit Sub
        ' Together with the next guard, this keeps the window start, checkIndex + 1 -
        ' patterns.Length, at zero or above and inside the list.
        If renkoData.Data.Count < patterns.Length Then Exit Sub
        If checkIndex + 1 < patterns.Length Then Exit Sub
        trend = renkoData.Data(checkIndex + 1 - patterns.Length)
        ' A quick numeric test on the first entry rejects most positions before any string work. A
        ' pattern entry that is not numeric makes CDbl throw.
        If CDbl(trend.Value) <> CDbl(patterns(0)) Then Exit Sub

        'check if the pattern in these bars
        Dim bPattern As String = String.Join(",", patterns).ToLower
        ' The window's values are joined as text in the same way and both sides are lowercased.
        ' Each pattern entry must therefore equal the value's string form exactly, not just
        ' numerically.
        Dim bPattern2 As String = String.Join(",", (From p As TechnicalOutputItem In ((renkoData.Data.Skip(checkIndex + 1 - patterns.Length)).Take(patterns.Length)) Select CStr(p.Value)).ToArray).ToLower

        If bPattern <> bPattern2 Then Exit Sub

        ' The loop bound in GetData keeps index inside the list, so this read stays in range.
        trend = renkoData.Data(index)

        ' Null bars are skipped, and the first bar whose date equals the signal brick's date is
        ' used.
        Dim item As HistoricalDataPoint = (From ss As HistoricalDataPoint In data.Data Where Not ss Is Nothing AndAlso ss.Date = trend.Date).FirstOrDefault

        ' With no bar on that date, the match is dropped and no signal is added.
        If item Is Nothing Then Exit Sub
        Select Case signalType
            Case SignalOutputItem.EnumSignalType.NoSignal
            Case SignalOutputItem.EnumSignalType.BuySignal
                ' Buy signals sit at the bar's low and sell signals at its high, matching the
                ' other add-ins in this file.
                output.Data.Add(New SignalOutputItem(CDec(item.Low), item.Date, signalType))
            Case SignalOutputItem.EnumSignalType.SellSignal
                output.Data.Add(New SignalOutputItem(CDec(item.High), item.Date, signalType))
        End Select
    End Sub

#End Region

End Class

#End Region

#End Region

#Region "Indicators"

#Region "MACD Flex Signal"

#Region "MACD Flex Input"

''' <summary>
'''     Inputs for the MACD Flex signal
''' </summary>
''' <remarks>
''' </remarks>
<Serializable>
Public NotInheritable Class MACDFlexInput
    Inherits LocalSignalInputBase

    <Display(Description:="Specifies which MACD indicator(s) will trigger buy / sell signal(s).")>
    Public Property Signal_Source As MACDSharedInput.EnumMACDSignalTrigger = MACDSharedInput.EnumMACDSignalTrigger.MACD_Moving_Average_Crosses

    <Display(Description:="Specifies which moving average to use in MACD.")>
    Public Property Moving_Average_Type As DataHelper.MovingAverageList = DataHelper.MovingAverageList.Ema

    <Display(Description:="Specifies period for slow portion of MACD. This value must always be greater than the Fast Period. The default is 26.")>
    Public Property Slow_Period As Integer = 26

    <Display(Description:="Specifies period for fast portion of MACD. The default is 12.")>
    Public Property Fast_Period As Integer = 12

    ''' <summary>
    ''' Declared Friend, so it cannot be set from outside the assembly and carries no Display
    ''' description.
    ''' </summary>
    Friend Property Period As Integer = 5

    <Display(Description:="Specifies period for signal portion of MACD. The default is 9.")>
    Public Property Signal_Period As Integer = 9

    Public Property Price_Type As HistoricalDataPoint.EnumPricePointType = HistoricalDataPoint.EnumPricePointType.Close

    <Display(Description:="Specifies the number of periods to offset data points. To shift data points forward in time use a positive value. To shift them backward use a negative value.")>
    Public Property Offset As Decimal = 0

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' With the defaults, this renders the symbol followed by "Ema Close S(26) F(12) G(9)".
            ' Underscores in the price type become spaces.
            Return String.Format(String.Concat(Symbol, " {0} {1} S({2}) F({3}) G({4}) "), Moving_Average_Type.ToString, Price_Type.ToString.Replace("_", " "), Slow_Period, Fast_Period, Signal_Period)
        End Get
    End Property

    Public Overrides Function IsValid() As Boolean
        ' Errors are cleared first so messages from an earlier check do not carry over into
        ' GetData's error copy.
        MyBase.Errors.Clear()
        If Slow_Period < 1 OrElse Fast_Period < 1 Then
            MyBase.Errors.Add("Input values must be greater than zero.")
            Return False
        ElseIf Slow_Period >= Fast_Period Then
            Return True
        Else
            MyBase.Errors.Add("Slow period is less than the fast period.")
            Return False
        End If
    End Function

    Public Overrides Function IsSafeRequest() As Boolean
        ' Returns True for every input, without inspecting any property.
        Return True
    End Function

End Class

#End Region

#Region "MACD Flex Addin"

''' <summary>
'''     MACDFlex
'''     Buy / Sell signals for MACD
'''     This edited version of MACD offers more flexibility for signals
'''     Flexiable MACD option using input variables
''' </summary>
''' <remarks>
''' </remarks>
<Serializable>
Public NotInheritable Class MACDFlex
    Inherits LocalSignalBase


    Public Sub New()
        MyBase.New
    End Sub

#Region "Addin Info"

    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Return New AddinClassInfo With {
                .Title = "[i] MACD Flex Signal",
                .Description = "Provides MACD buy/sell signal features and variable inputs for signal flexibility.",
                .UniqueGUID = "55b3e2b3-b5c2-4bca-990e-8db67a9b6d2c",
                .AddinType = AddinClassInfo.EnumAddinType.Signals,
                .Released = New Date(2013, 9, 18),
                .QuickInfoURL = "http://www.vendor.example/datawarehouse/help/manual/signals/20_MACD_Flex_Signal.htm"
            }
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Get signals based on MACD indicator.
    ''' </summary>
    ''' <param name="e">MACD input parameters.</param>
    ''' <returns>Signal output.</returns>
    ''' <remarks>
    ''' Buy signal:
    ''' Bull trend > 0
    ''' Set direction buy:
    ''' Trend cross over signal line
    ''' Price close above signal
    ''' 
    ''' Sell signal:
    ''' Bear trend &lt; 0
    ''' Set direction sell:
    ''' Trend cross below signal line
    ''' Price close below signal
    ''' </remarks>
    Public Function GetData(ByVal e As MACDFlexInput) As SignalOutput
        Dim output As New SignalOutput
        If Not e.IsValid Then
            output.Errors.Clear()
            output.Errors.Add(e.Errors)
            If Not output.Errors.HasErrors Then
                output.Errors.Add("Check input")
            End If
            Return output
        End If
        Dim data = e.garleDor.Data.OHLC(e)
        ' If the bars are not ready, nothing is computed and no error is added, so the output
        ' comes back empty.
        If data.IsDataReady Then
            ' All MACD series are requested so that both chains used below exist. Signal_Source is
            ' set explicitly in addition to the copied settings.
            Dim input As New MACDSharedInput()
            input.CopyFrom(e)
            input.MACDIndicator = MACDSharedInput.EnumMACDIndicator.All
            input.Signal_Source = e.Signal_Source
            input.ConnectFrom(e)
            Dim macdOutput As TechnicalOutput = MACDSharedIndicator.GetData(input, data)
            ' The connection is cleared from the temporary input once results are in hand; the
            ' input is not used afterwards.
            input.garleDor = Nothing
            ' This needs at least two chains and a non-empty first chain. Chain 0 is tested
            ' against zero, and chain 1 is paired with it for moving-average crossings.
            If macdOutput.Data.Count > 1 AndAlso macdOutput.Data(0).Data.Count > 0 Then
                Select Case e.Signal_Source
                    Case MACDSharedInput.EnumMACDSignalTrigger.MACD_Above_Below_Zero, MACDSharedInput.EnumMACDSignalTrigger.MACD_Crossing_Zero
                        ' More than two values are required. The loop starts at 1 so each value
                        ' has a predecessor for the crossing test.
                        If macdOutput.Data(0).Data.Count > 2 Then

                            Dim st As TechnicalOutputItem
                            Dim el As HistoricalDataPoint
                            Dim signalSourceType As MACDSharedInput.EnumMACDSignalTrigger = e.Signal_Source
                            For i As Integer = 1 To macdOutput.Data(0).Data.Count - 1
                                st = macdOutput.Data(0).Data(i)
                                ' Bars are matched by exact date. A MACD value with no bar on its
                                ' date yields no signal.
                                el = (From ss In data.Data Where ss.Date = st.Date).FirstOrDefault
                                If el IsNot Nothing Then
                                    If signalSourceType = MACDSharedInput.EnumMACDSignalTrigger.MACD_Crossing_Zero Then
                                        Dim lastItem = macdOutput.Data(0).Data(i - 1)
                                        ' In crossing mode, the previous and current value are
                                        ' compared against the zero level, so a signal appears
                                        ' only on the bar where the level is crossed.
                                        If DataHelper.CrossesAbove(lastItem.Value, st.Value, 0) Then
                                            output.Data.Add(New SignalOutputItem(CDec(el.Low), el.Date, SignalOutputItem.EnumSignalType.BuySignal))
                                        ElseIf DataHelper.CrossesBelow(lastItem.Value, st.Value, 0) Then
                                            output.Data.Add(New SignalOutputItem(CDec(el.High), el.Date, SignalOutputItem.EnumSignalType.SellSignal))
                                        End If
                                    ElseIf signalSourceType = MACDSharedInput.EnumMACDSignalTrigger.MACD_Above_Below_Zero Then
                                        ' Level mode signals on every bar instead: each positive
                                        ' value gives a buy, each negative value a sell, and
                                        ' exactly zero gives nothing.
                                        If st.Value > 0 Then
                                            output.Data.Add(New SignalOutputItem(CDec(el.Low), el.Date, SignalOutputItem.EnumSignalType.BuySignal))
                                        ElseIf st.Value < 0 Then
                                            output.Data.Add(New SignalOutputItem(CDec(el.High), el.Date, SignalOutputItem.EnumSignalType.SellSignal))
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Case MACDSharedInput.EnumMACDSignalTrigger.MACD_Moving_Average_Crosses
                        ' The output object is replaced by the crossing signals between chain 1
                        ' and chain 0, using Offset and Interval. Anything held in the earlier
                        ' output is discarded.
                        output = macdOutput.Data(1).ToPairCrossingBuySellSignals(macdOutput.Data(0), e.Offset, e.Interval)
                        If output.Data.Count > 0 Then
                            For Each el In output.Data
                                Dim dt = el.Date
                                Select Case el.SignalType
                                    Case SignalOutputItem.EnumSignalType.NoSignal
                                    Case SignalOutputItem.EnumSignalType.BuySignal
                                        ' Each signal's value is overwritten with the low (buy) or
                                        ' high (sell) of bars sharing its date. If several match,
                                        ' the last one wins; if none match, the value stays as
                                        ' produced.
                                        data.Data.Where(Function(ss) ss.Date = dt).ToList.ForEach(Sub(dp) el.Value = CDec(dp.Low))
                                    Case SignalOutputItem.EnumSignalType.SellSignal
                                        data.Data.Where(Function(ss) ss.Date = dt).ToList.ForEach(Sub(dp) el.Value = CDec(dp.High))
                                End Select
                            Next
                        End If
                End Select
                ' Runs for every trigger mode, but only when the MACD output passed the size check
                ' above.
                Process(output, e)
            End If
        End If
        Return output

    End Function

End Class

#End Region

#End Region

#Region "Fisher Signal v3"


#Region "Fisher Crosses Signal Input"

''' <summary>
'''     Inputs for Fisher Trigger return
''' </summary>
''' <remarks>
'''     When Fisher Transform indicator changes direction, it can be used as a signal. Derive buy and sell signals when
'''     Fisher Transform indicator changes direction.
''' </remarks>
<Serializable>
Public NotInheritable Class FisherCrossesInput
    Inherits LocalSignalInputBase

    ''' <summary>
    ''' Specifies the type of price to use in calculating the transform.
    ''' </summary>
    Public Property Price_Type As HistoricalDataPoint.EnumPricePointType = HistoricalDataPoint.EnumPricePointType.Average_Price

    ''' <summary>
    '''  Selects the data target for transformation.
    ''' </summary>
    Public Property Transform_Target As FisherSharedInput.EnumFisherTransformTarget = FisherSharedInput.EnumFisherTransformTarget.Historical_Prices

    ''' <summary>
    ''' Period for calculating data boundaries where 1.0 and -1.0 have the highest probability of occurring.
    ''' </summary>
    Public Property Period As Integer = 10

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' Only Price_Type has its underscores replaced with spaces; Transform_Target appears
            ' under its enum name unchanged.
            Return String.Format(String.Concat(Symbol, " {0} S({1} {2})  ) "), CStr(Transform_Target.ToString), CStr(Price_Type.ToString()).Replace("_", " "), CInt(Period))
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        ' Returns True for every input, without inspecting any property.
        Return True
    End Function

End Class

#End Region

#Region "Fisher Transform Signal Addin"

''' <summary>
'''     This indicator is to give you a sharper technical edge by using the Inverse Fisher Transform.
'''     The Inverse Fisher Transform is applied to oscillators so the turning points in the price waveform become easy
'''     to spot. Implements a Fisher Transform Signal.
''' </summary>
''' <remarks>
''' </remarks>
<Serializable>
Public NotInheritable Class FisherCrosses
    Inherits LocalSignalBase

    Public Sub New()
        MyBase.New
    End Sub

#Region "Addin info"

    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Return New AddinClassInfo With {
                .Title = "[i] Fisher Transform Crosses",
                .Description = "Provides buy /sell signals based on Fisher Transform Indicator crossing.",
                .UniqueGUID = "2bee3482-f199-4da4-84dc-4a90d9a09aa7",
                .AddinType = AddinClassInfo.EnumAddinType.Signals,
                .Released = New Date(2013, 8, 15)
            }
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Get signal based on Fisher Transform crosses.
    ''' </summary>
    ''' <param name="e">Fisher input parameters.</param>
    ''' <returns>Data output.</returns>
    ''' <remarks>
    '''     Buy and sell signals are placed where the Fisher Transform and its trigger line cross.
    ''' </remarks>
    Public Function GetData(ByVal e As FisherCrossesInput) As SignalOutput
        Dim output As New SignalOutput
        If Not e.IsValid Then
            output.Errors.Clear()
            output.Errors.Add(e.Errors)
            If Not output.Errors.HasErrors Then
                output.Errors.Add("Check input")
            End If
            Return output
        End If

        Dim data = e.garleDor.Data.OHLC(e)
        If data.IsDataReady Then
            Dim input As New FisherSharedInput()
            ' The connection is attached before the settings are copied. The three Fisher settings
            ' are then set explicitly, and all Fisher series are requested so both chains used
            ' below are present.
            input.ConnectFrom(e)
            input.CopyFrom(e)

            input.Price_Type = e.Price_Type
            input.Transform_Target = e.Transform_Target
            input.Period = e.Period
            input.FisherIndicator = FisherSharedInput.EnumFisherIndicator.All

            Dim rFisher As TechnicalOutput = Calculations.FisherTransformCalculator.GetData(input)
            ' Crossings between chain 1 and chain 0 become the output. Offset is read from the
            ' copied input rather than from e.
            output = rFisher.Data(1).ToPairCrossingBuySellSignals(rFisher.Data(0), input.Offset, e.Interval)
            Dim rb As Integer = output.Data.Count


            If rb > 0 Then
                Dim ps As HistoricalDataPoint = data.Data(0)
                For Each el In output.Data
                    Dim dt As Date = el.Date

                    ' The price comes from the last bar, in list order, dated at or before the
                    ' signal. When bars are in ascending date order, a signal falling between bars
                    ' takes the preceding bar's price.
                    ps = (From f As HistoricalDataPoint In data.Data Where Not f Is Nothing AndAlso dt >= f.Date).LastOrDefault
                    ' If no bar is dated at or before the signal, that signal keeps the value
                    ' produced by the crossing step.
                    If ps Is Nothing Then Continue For
                    el.Value = CDec(If(el.SignalType = SignalOutputItem.EnumSignalType.BuySignal, ps.Low, ps.High))
                Next
            End If
            Process(output, e)
        Else
            ' Unlike the MACD add-in, a not-ready data set is reported as an error here.
            output.Errors.Add("Data not ready!")
        End If
        Return output
    End Function

End Class

#End Region

#End Region

#Region "Momentum Moving Average Result"


''' <summary>
'''     Summarizes the Momentum Moving Average relationship between a target EMA and of fast and slow EMA of the Momentum of
'''     the target source variable.
''' </summary>
''' <remarks>
''' </remarks>
<Serializable>
Public NotInheritable Class MomentumMovingAverageResult

    Public ReadOnly Property MomentumMovingAverageAbsolute As Decimal
        Get
            ' Gives the magnitude regardless of direction; for example, a Momentum of -3.5 reads
            ' as 3.5.
            Return Math.Abs(Momentum)
        End Get
    End Property

    Public Type As DataHelper.BullBearBehavior3Options = DataHelper.BullBearBehavior3Options.Neutral

    ''' <summary>
    ''' Assigning Nothing to a Decimal yields 0, so a new result starts with zero momentum and a
    ''' Neutral type.
    ''' </summary>
    Public Momentum As Decimal = Nothing

End Class

#End Region

#End Region
