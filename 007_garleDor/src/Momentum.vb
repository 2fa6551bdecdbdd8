' Finds momentum signals by comparing each candle's chosen price with the same price from Candles
' bars earlier. GetData loops over the OHLC chain and asks the shared GetMomentumResult for the
' signed difference and its direction. It drops differences whose size falls outside the optional
' minimum and maximum. A rise becomes a buy at the candle's low, and a fall becomes a sell at its
' high. MomentumInput holds the lookback length, the bounds and the price type, and validates
' itself before any data is read.
Imports garleDor.Addin
Imports garleDor.Data
Imports garleDor.DataHelper
Imports garleDor.Interfaces
Imports System.ComponentModel.DataAnnotations

<Serializable> Public NotInheritable Class MomentumResult
    ''' <summary>
    ''' Defaults describe a flat move: Neutral type and zero momentum.
    ''' </summary>
    Public [Type] As DataHelper.BullBearBehavior3Options = DataHelper.BullBearBehavior3Options.Neutral
    Public Momentum As Decimal = 0
    ''' <summary>
    ''' The size of the move without its sign is what the minimum and maximum filters in GetData
    ''' compare against.
    ''' </summary>
    ReadOnly Property MomentumAbsolute As Decimal
        Get
            Return Math.Abs(Momentum)
        End Get
    End Property
End Class
<Serializable> Public NotInheritable Class MomentumInput
    Inherits LocalSignalInputBase
    Private _Candles As Integer = 3
    <Display(Description:="Number of candles to use when determining the Momentum. Minimum value is 1.")>
    Public Property Candles As Integer
        Get
            Return _Candles
        End Get
        Set(ByVal value As Integer)
            ' Values below 1 are raised to 1, so a lookback of zero or less cannot be stored
            ' through this property.
            If value < 1 Then value = 1
            _Candles = value
        End Set
    End Property

    <Display(Description:="Minimum value to be considered as a Momentum signal. Zero denotes no minimum momentum.")>
    Public Property Minimum_Value As Decimal = 0

    <Display(Description:="Maximum value to be considered as a Momentum signal. Zero denotes no maximum momentum.")>
    Public Property Maximum_Value As Decimal = 0

    <Display(Description:="Specifies the method used to calculate the Momentum.")>
    Public Property Compare_Type As garleDor.Data.HistoricalDataPoint.EnumPricePointType = HistoricalDataPoint.EnumPricePointType.Close

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return (Symbol & String.Format(" mn {0} mx {1} t {2}", Minimum_Value, Maximum_Value, Compare_Type.ToString)).Trim
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function
    Public Overrides Function IsValid() As Boolean
        ' Errors is cleared first, so messages from an earlier validation do not carry into this
        ' result.
        Errors.Clear()
        TechnicalInputBase.AddMustBeGreaterThan(Errors, "Candles", Candles, 0)
        Return Not Errors.HasErrors
    End Function
End Class
<Serializable> Public NotInheritable Class Momentum
    Inherits LocalSignalBase
    Public Overrides ReadOnly Property AddinInfo As garleDor.Addin.AddinClassInfo
        Get
            Return New garleDor.Addin.AddinClassInfo With {
                .Title = "[i] Momentum Finder",
                .Description = "Signals buy or sell based on Momentum criteria.",
                .UniqueGUID = "62F1EA07-6150-4F3F-A9BB-82596A3F9AD9",
                .AddinType = AddinClassInfo.EnumAddinType.LocalSignalModule,
                .Released = New Date(2013, 1, 15),
                .QuickInfoURL = "http://www.garledor.example/datawarehouse/help/manual/05_working_with_garledor/_strategies/strategy_reference/signals/20_Momentum_Finder.htm"
            }
        End Get
    End Property
    Public Function GetData(ByVal e As MomentumInput) As garleDor.Addin.SignalOutput
        Dim output As New garleDor.Addin.SignalOutput
        If Not e.IsValid() Then
            With output.Errors
                .Clear()
                .Add(e.Errors)
                If Not .HasErrors Then .Add("Check input")
            End With
            Return output
        End If
        Dim dpc As garleDor.Data.HistoricalDataPointChain = e.garleDor.Data.OHLC(e)
        Dim Candle As garleDor.Data.HistoricalDataPoint
        Dim MomentumData As MomentumResult
        Dim limit As Integer = dpc.Data.Count
        ' An empty chain reports "Data not ready!" and skips Process. A non-empty chain runs
        ' Process even when too short to produce signals.
        If limit > 0 Then
            If limit > e.Candles Then
                ' Each candle i is paired with the candle Candles bars earlier. For example,
                ' Candles = 3 and 10 points compare 0 with 3, 1 with 4, and so on up to 6 with 9.
                For i As Integer = e.Candles To limit - 1
                    Dim PreviousCandle As garleDor.Data.HistoricalDataPoint = dpc.Data(i - e.Candles)
                    Candle = dpc.Data(i)

                    MomentumData = GetMomentumResult(PreviousCandle, Candle, e.Compare_Type)

                    ' Both bounds are exclusive, and a zero bound is ignored. For example, with a
                    ' minimum of 1 and a maximum of 5, a momentum of 1 or -5 is skipped, while 3
                    ' or -3 is kept.
                    If (MomentumData.MomentumAbsolute <= e.Minimum_Value AndAlso e.Minimum_Value <> 0) OrElse (MomentumData.MomentumAbsolute >= e.Maximum_Value AndAlso e.Maximum_Value <> 0) Then Continue For

                    ' Equal prices leave the type Neutral and produce no signal.
                    If MomentumData.Type <> DataHelper.BullBearBehavior3Options.Neutral Then
                        Select Case MomentumData.Type
                            Case DataHelper.BullBearBehavior3Options.Bullish
                                output.Data.Add(New garleDor.Addin.SignalOutputItem(CDec(Candle.Low), Candle.Date, SignalOutputItem.EnumSignalType.BuySignalOnly))
                            Case DataHelper.BullBearBehavior3Options.Bearish
                                output.Data.Add(New garleDor.Addin.SignalOutputItem(CDec(Candle.High), Candle.Date, SignalOutputItem.EnumSignalType.SellSignalOnly))
                        End Select
                    End If
                Next
            End If
            Process(output, e)
        Else
            output.Errors.Add("Data not ready!")
        End If
        Return output
    End Function
    ''' <summary>
    ''' Momentum is the current price minus the earlier price, using the same price point on both
    ''' candles. For example, 100 then 103 gives +3, Bullish, and 103 then 100 gives -3, Bearish.
    ''' Prices are read as Double and converted to Decimal for the result.
    ''' </summary>
    Public Shared Function GetMomentumResult(ByVal fpt As garleDor.Data.HistoricalDataPoint, ByVal CurrentPoint As garleDor.Data.HistoricalDataPoint, ByVal e As garleDor.Data.HistoricalDataPoint.EnumPricePointType) As MomentumResult
        Dim ApplPrice_A As Double = fpt.GetPricePointValue(e)
        Dim ApplPrice_B As Double = CurrentPoint.GetPricePointValue(e)
        Dim RetVal As New MomentumResult
        RetVal.Type = DataHelper.BullBearBehavior3Options.Neutral
        RetVal.Momentum = CDec(ApplPrice_B - ApplPrice_A)

        If ApplPrice_A < ApplPrice_B Then RetVal.Type = DataHelper.BullBearBehavior3Options.Bullish
        If ApplPrice_A > ApplPrice_B Then RetVal.Type = DataHelper.BullBearBehavior3Options.Bearish
        Return RetVal
    End Function
End Class
