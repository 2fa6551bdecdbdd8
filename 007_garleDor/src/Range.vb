' Measures where a candle's chosen price sits inside a high-low range, as a percentage from the
' low (0) to the high (100). At or above Bullish_Range it emits a buy at the candle's low, and at
' or below Bearish_Range a sell at its high. RangeInput picks how the range is built. One option
' uses the preceding Candles bars. Another uses the running high and low of the chain up to each
' candle. The last uses the 52-week high and low from the symbol's quote. In every method the
' current price is folded into the range before the percentage is taken, and flat ranges are
' skipped.
Imports garleDor.Addin
Imports garleDor.Data
Imports garleDor.Interfaces
Imports System.ComponentModel.DataAnnotations

<Serializable> Public NotInheritable Class RangeInput
    Inherits LocalSignalInputBase

    ''' <summary>
    ''' Chooses the range source used by Range.GetData.
    ''' </summary>
    Public Enum EnumRangeSelectionMethod
        Candles
        Intraday
        _52_Week
    End Enum

    <Display(Description:="Specifies the method used to calculate the range bias.")>
    Public Property Selection_Method As EnumRangeSelectionMethod = EnumRangeSelectionMethod.Intraday

    Private _Candles As Integer = 3
    <Display(Description:="Number of candles to use when determining the Range. Minimum value is 1.")>
    Public Property Candles As Integer
        Get
            Return _Candles
        End Get
        Set(ByVal value As Integer)
            ' Values below 1 become 1, so the Candles window always holds at least one earlier
            ' bar.
            If value < 1 Then value = 1
            _Candles = value
        End Set
    End Property

    Private _Bullish_Range As Decimal = 80
    <Display(Description:="Specifies a percentage value equal to or greater than that indicates a bullish environment. Decimals and values from 0 to 100 are valid.")>
    Public Property Bullish_Range As Decimal
        Get
            Return _Bullish_Range
        End Get
        Set(ByVal value As Decimal)
            ' Input is clamped to 0 through 100 to match the percentage scale that GetData
            ' computes.
            If value > 100 Then value = 100
            If value < 0 Then value = 0
            _Bullish_Range = value
        End Set
    End Property

    Private _Bearish_Range As Decimal = 20
    <Display(Description:="Specifies a percentage value equal to or less than that indicates a bearish environment. Decimals and values from 0 to 100 are valid.")>
    Public Property Bearish_Range As Decimal
        Get
            Return _Bearish_Range
        End Get
        Set(ByVal value As Decimal)
            ' Same clamping as Bullish_Range. The two thresholds are not checked against each
            ' other, so they can overlap.
            If value > 100 Then value = 100
            If value < 0 Then value = 0
            _Bearish_Range = value
        End Set
    End Property

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return (Symbol & String.Format(" blr({0}) brr({1}) t({2})", Bullish_Range, Bearish_Range, Candles_Compare_Type.ToString)).Trim
        End Get
    End Property

    <Display(Description:="Specifies the method used to calculate the Range.")>
    Public Property Candles_Compare_Type As garleDor.Data.HistoricalDataPoint.EnumPricePointType = HistoricalDataPoint.EnumPricePointType.High

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    Public Overrides Function IsValid() As Boolean
        ' Only Candles is checked here, and the range thresholds rely on their setters' clamping.
        Errors.Clear()
        TechnicalInputBase.AddMustBeGreaterThan(Errors, "Candles", Candles, 0)
        Return Not Errors.HasErrors
    End Function
End Class
<Serializable> Public NotInheritable Class Range
    Inherits LocalSignalBase
    Public Overrides ReadOnly Property AddinInfo As garleDor.Addin.AddinClassInfo
        Get
            Return New garleDor.Addin.AddinClassInfo With {
                .Title = "[i] Range Bias",
                .Description = "Signals buy or sell based on Range criteria.",
                .UniqueGUID = "284FF657-FB6D-4306-AC6A-EB6B2747B138",
                .AddinType = AddinClassInfo.EnumAddinType.LocalSignalModule,
                .Released = New Date(2016, 1, 15),
                .QuickInfoURL = "http://www.garledor.example/datawarehouse/help/manual/05_working_with_garledor/_strategies/strategy_reference/signals/20_Range.htm"
            }
        End Get
    End Property
    Public Function GetData(ByVal e As RangeInput) As garleDor.Addin.SignalOutput

        Dim output As New garleDor.Addin.SignalOutput
        If Not e.IsValid() Then
            With output.Errors
                .Clear()
                .Add(e.Errors)
                If Not .HasErrors Then .Add("Check input")
            End With
            Return output
        End If
        Dim fHistdpc As garleDor.Data.HistoricalDataPointChain = e.garleDor.Data.OHLC(e)

        Dim Candle As garleDor.Data.HistoricalDataPoint
        ' Decimal Nothing is 0, so these start at zero and are overwritten for each candle.
        Dim fmax As Decimal = Nothing
        Dim fmin As Decimal = Nothing
        Dim fCurrent As Decimal = Nothing
        Dim fdiff As Decimal = Nothing
        Dim DataPointType As garleDor.Data.HistoricalDataPoint.EnumPricePointType = e.Candles_Compare_Type

        Dim limit As Integer = fHistdpc.Data.Count
        ' An empty chain reports "Data not ready!" and skips Process. Otherwise Process runs after
        ' whichever method was chosen.
        If limit > 0 Then
            Select Case e.Selection_Method
                Case RangeInput.EnumRangeSelectionMethod.Candles
                    ' Candles mode needs more points than Candles, so the first candle scored is
                    ' at index Candles.
                    If limit > e.Candles Then
                        For i As Integer = e.Candles To limit - 1
                            Dim DataIndex As Integer = (i - e.Candles)
                            Dim StartCandle As garleDor.Data.HistoricalDataPoint = fHistdpc.Data(DataIndex)
                            Candle = fHistdpc.Data(i)
                            fCurrent = Candle.GetPricePointValue(DataPointType)

                            ' The window covers the Candles bars just before i, not including i.
                            ' For example, Candles = 3 and i = 5 use bars 2, 3 and 4.
                            fmax = fHistdpc.Data.Skip((i - e.Candles)).Take(e.Candles).Max(Function(d) d.GetPricePointValue(DataPointType))
                            fmin = fHistdpc.Data.Skip((i - e.Candles)).Take(e.Candles).Min(Function(d) d.GetPricePointValue(DataPointType))

                            ' Folding the current price into the range keeps it between fmin and
                            ' fmax, so the percentage stays within 0 to 100.
                            fmax = Math.Max(fCurrent, fmax)
                            fmin = Math.Min(fCurrent, fmin)

                            fdiff = fmax - fmin
                            ' A flat range would divide by zero, so that candle is skipped.
                            If fdiff <= 0 Then
                                Continue For
                            End If
                            ' For example, a minimum of 90, a maximum of 110 and a current price
                            ' of 105 give 15 / 20 × 100 = 75. With the default thresholds of 80
                            ' and 20, that is Neutral.
                            Dim fCalcValue As Decimal = (Math.Abs(fmin - fCurrent) / fdiff) * 100D

                            Dim CurrentBar As DataHelper.BullBearBehavior3Options = DataHelper.BullBearBehavior3Options.Neutral
                            If fCalcValue >= e.Bullish_Range Then CurrentBar = DataHelper.BullBearBehavior3Options.Bullish
                            ' The bearish test runs second, so if overlapping thresholds make both
                            ' true, the candle is treated as Bearish.
                            If fCalcValue <= e.Bearish_Range Then CurrentBar = DataHelper.BullBearBehavior3Options.Bearish

                            Select Case CurrentBar
                                Case DataHelper.BullBearBehavior3Options.Bullish
                                    output.Data.Add(New garleDor.Addin.SignalOutputItem(CDec(Candle.Low), Candle.Date, SignalOutputItem.EnumSignalType.BuySignalOnly))
                                Case DataHelper.BullBearBehavior3Options.Bearish
                                    output.Data.Add(New garleDor.Addin.SignalOutputItem(CDec(Candle.High), Candle.Date, SignalOutputItem.EnumSignalType.SellSignalOnly))
                            End Select
                        Next
                    End If
                Case RangeInput.EnumRangeSelectionMethod.Intraday, RangeInput.EnumRangeSelectionMethod._52_Week
                    Dim q = e.garleDor.Data.Quote(e.Symbol)
                    ' If the quote is not ready, no candles are scored, but Process still runs.
                    If q.IsDataReady Then
                        For index As Integer = 0 To limit - 1
                            Candle = fHistdpc.Data(index)
                            fCurrent = Candle.GetPricePointValue(DataPointType)
                            If e.Selection_Method = RangeInput.EnumRangeSelectionMethod.Intraday Then
                                ' Intraday uses the running highest High and lowest Low from the
                                ' start of the chain through the current candle, whatever the
                                ' compare type. Only fCurrent uses Candles_Compare_Type.
                                fmax = CDec(fHistdpc.Data.Take(index + 1).Max(Function(d) d.High))
                                fmin = CDec(fHistdpc.Data.Take(index + 1).Min(Function(d) d.Low))
                            Else
                                ' The 52-week mode uses the same quote high and low for every
                                ' candle.
                                fmax = q.high52
                                fmin = q.low52
                            End If

                            fmax = Math.Max(fCurrent, fmax)
                            fmin = Math.Min(fCurrent, fmin)
                            fdiff = fmax - fmin
                            If fdiff <= 0 Then
                                Continue For
                            End If
                            ' Any exception while scoring or adding the signal is swallowed, and
                            ' the loop moves on to the next candle without a signal.
                            Try
                                Dim fCalcValue As Decimal = (Math.Abs(fCurrent - fmin) / fdiff) * 100D

                                Dim CurrentBar As DataHelper.BullBearBehavior3Options = DataHelper.BullBearBehavior3Options.Neutral
                                If fCalcValue >= e.Bullish_Range Then CurrentBar = DataHelper.BullBearBehavior3Options.Bullish
                                If fCalcValue <= e.Bearish_Range Then CurrentBar = DataHelper.BullBearBehavior3Options.Bearish

                                Select Case CurrentBar
                                    Case DataHelper.BullBearBehavior3Options.Bullish
                                        output.Data.Add(New garleDor.Addin.SignalOutputItem(CDec(Candle.Low), Candle.Date, SignalOutputItem.EnumSignalType.BuySignalOnly))
                                    Case DataHelper.BullBearBehavior3Options.Bearish
                                        output.Data.Add(New garleDor.Addin.SignalOutputItem(CDec(Candle.High), Candle.Date, SignalOutputItem.EnumSignalType.SellSignalOnly))
                                End Select
                            Catch ex As Exception
                            End Try
                        Next
                    End If
            End Select

            Process(output, e)

        Else
            output.Errors.Add("Data not ready!")
        End If
        Return output
    End Function
    ''' <summary>
    ''' Compares two points on Candles_Compare_Type and returns Bullish when the second is higher,
    ''' Bearish when it is lower, and Neutral when they are equal.
    ''' </summary>
    Private Function GetRangeResult(ByVal A As garleDor.Data.HistoricalDataPoint, ByVal B As garleDor.Data.HistoricalDataPoint, ByVal e As RangeInput) As DataHelper.BullBearBehavior3Options
        Dim ApplPrice_A As Double = A.GetPricePointValue(e.Candles_Compare_Type)
        Dim ApplPrice_B As Double = B.GetPricePointValue(e.Candles_Compare_Type)

        If ApplPrice_A < ApplPrice_B Then Return DataHelper.BullBearBehavior3Options.Bullish
        If ApplPrice_A > ApplPrice_B Then Return DataHelper.BullBearBehavior3Options.Bearish
        Return DataHelper.BullBearBehavior3Options.Neutral
    End Function
End Class
