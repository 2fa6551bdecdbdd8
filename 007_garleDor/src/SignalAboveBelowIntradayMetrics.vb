' Produces buy or sell signals by comparing each candle's trigger price with an intraday metric
' level, taken over a window of candles and shifted by an offset. AboveBelowIntradayMetricsInput
' holds the settings and clamps the window size and shift as they are set.
' AboveBelowIntradayMetrics.GetData validates that input, loads history and a quote, and asks
' DataHelper for the metric at each bar. It passes that metric to Behavior, which applies the
' offset, tests When and maps a pass to the GenerateSignals direction. The collected signals are
' then handed to the inherited Process.
#Region " Imports "

Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Attributes
Imports garleDor.Controls.Interfaces
Imports garleDor.Data
Imports garleDor.Indicators
Imports garleDor.Addin
Imports garleDor.Interfaces
Imports garleDor.Enums

#End Region

#Region " garleDor "

#Region " Above Below Intraday Metrics "

#Region " Strategy Input "

''' <summary>
''' Settings read by AboveBelowIntradayMetrics; the whole object is also passed as e to
''' DataHelper.GetSelectionData.
''' </summary>
<Serializable()> Public NotInheritable Class AboveBelowIntradayMetricsInput

    Inherits LocalSignalInputBase
    Implements IHistoricalDataWindowSelection

#Region " Signal Inclusion "

    Private _GenerateSignals As SignalOutputItem.EnumSignalMinimalTypes = SignalOutputItem.EnumSignalMinimalTypes.Buy
    <Display(Name:="Generate", Order:=-97)> Public Property GenerateSignals() As SignalOutputItem.EnumSignalMinimalTypes
        Get
            Return _GenerateSignals
        End Get
        Set(ByVal value As SignalOutputItem.EnumSignalMinimalTypes)
            _GenerateSignals = value
        End Set
    End Property

    Private _Include As SignalOutputItem.BuySellInclusionFilter = SignalOutputItem.BuySellInclusionFilter.Both
    <HideFormMember()> Public Overrides Property Include() As SignalOutputItem.BuySellInclusionFilter
        Get
            Return _Include
        End Get
        Set(ByVal value As SignalOutputItem.BuySellInclusionFilter)
            _Include = value
        End Set
    End Property

#End Region

#Region " Signal Properties "

    Private _Trigger_Price As HistoricalDataPoint.EnumPricePointType = HistoricalDataPoint.EnumPricePointType.Close
    <Display(Description:="Specifies what type of price will trigger signal.")> Public Property Trigger_Price() As HistoricalDataPoint.EnumPricePointType
        Get
            Return _Trigger_Price
        End Get
        Set(ByVal value As HistoricalDataPoint.EnumPricePointType)
            _Trigger_Price = value
        End Set
    End Property

    <Display(Description:="Specifies when the condition is valid."), FormSeparator("Condition")> Public Property [When]() As DataHelper.EnumLevelAboveBelowType = DataHelper.EnumLevelAboveBelowType.Above

    <Display(Description:="Specifies the price point type used to calculate signal.")> Public Property Where() As DataHelper.EnumIntradayMetrics = DataHelper.EnumIntradayMetrics.High

    Private _Selection_Size As Integer
    <Display(Description:="Specifies the amount of candles to select. Zero denotes select all candles."), FormSeparator("Selection")> _
    Public Property Selection_Window_Size() As Integer Implements IHistoricalDataWindowSelection.Selection_Window_Size
        Get
            Return _Selection_Size
        End Get
        Set(ByVal value As Integer)
            ' Negative sizes become 0, which the description treats as selecting all candles.
            If value < 0 Then value = 0
            _Selection_Size = value
        End Set
    End Property

    Private _Selection_Offset As Integer
    <Display(Name:="Selection Shift", Description:="Specifies the amount to shift the candle selection in the past.")> _
    Public Property Selection_Shift() As Integer Implements IHistoricalDataWindowSelection.Selection_Shift
        Get
            Return _Selection_Offset
        End Get
        Set(ByVal value As Integer)
            ' Any value below 1 is stored as 1; for example, assigning 0 or -3 stores 1.
            If value < 1 Then value = 1
            _Selection_Offset = value
        End Set
    End Property

    <Display(Description:="Specifies offset unit."), FormSeparator("Offset")> Public Property Offset_Unit() As EnumAmountUnit = EnumAmountUnit.Point

    <Display(Description:="Specifies the amount to offset from the selected Intraday Metrics setting specified by 'Where'.")> _
    Public Property Offset() As Decimal = 0

#End Region

#Region " SubTitle "

    Public Overrides ReadOnly Property SubTitle() As String
        Get
            ' Example: Symbol XYZ, window 20, Where High and When Above give "XYZ c(20) u(High)
            ' r(Above)".
            Return String.Concat(Me.Symbol, String.Format(" c({0}) u({1}) r({2})", Selection_Window_Size, Where.ToString, [When].ToString)).Trim
        End Get
    End Property

#End Region

#Region " Methods "

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

#End Region

End Class

#End Region

#Region " Strategy Code "

''' <summary>
''' Signal add-in that declares no fields of its own; all settings arrive in the input passed to
''' GetData.
''' </summary>
<Serializable()> Public NotInheritable Class AboveBelowIntradayMetrics

    Inherits LocalSignalBase

#Region " Implementation "

#Region " Public Overridable "

#Region " ReadOnly Properties "

    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get
            Return New AddinClassInfo With {.Title = "[i] Above Below Intraday Metrics", _
                .Description = "Signals buy or sell when comparing current price to various intraday metrics.", _
                .UniqueGUID = "EED1E693-AFDE-4B33-A206-2510B329D7C0", _
                .AddinType = AddinClassInfo.EnumAddinType.Signal, _
                .QuickInfoURL = "http://www.addins.example/DataWarehouse/Help/Manual/05_Working_With_Addins/_Strategies/Strategy_Reference/Signals/20_Above_Below_Intraday_Metrics.htm", _
                .Version = 3, _
                .Released = New Date(2015, 4, 15)}
        End Get
    End Property

#End Region

#Region " Functions "

    Public Function GetData(e As AboveBelowIntradayMetricsInput) As SignalOutput

        Dim Output As New SignalOutput

        If e.IsValid = False Then
            Output.Errors.Clear()
            Output.Errors.Add(e.Errors)
            If Output.Errors.HasErrors() = False Then Output.Errors.Add("Check input")
            Return Output
        End If

        Dim History As HistoricalDataPointChain = e.garleDor.Data.OHLC(e)
        Dim QuoteObject As Quote = e.garleDor.Data.Quote(e.Symbol)
        Dim HistoryCount As Integer = History.Data.Count

        ' Needs a ready quote and more bars than shift plus window; for example, shift 1 and
        ' window 20 need at least 22 bars. Otherwise the output comes back empty and without
        ' errors.
        If QuoteObject.IsDataReady() = True AndAlso HistoryCount > Math.Abs(e.Selection_Shift + e.Selection_Window_Size) Then

            ' Every bar is evaluated, including the earliest ones; where the window falls for a
            ' given BarIndex is decided by DataHelper.GetSelectionData.
            For BarIndex As Integer = 0 To HistoryCount - 1

                Dim IntradayMetricValue As Decimal = DataHelper.GetIntradayMetric(e.Where, DataHelper.GetSelectionData(e, History, BarIndex), QuoteObject)

                ' A metric of zero or below yields no signal for that bar.
                If IntradayMetricValue > 0 Then

                    Dim HistoricalDataPointItem = History.Data(BarIndex)

                    Select Case Me.Behavior(IntradayMetricValue, HistoricalDataPointItem, e, QuoteObject)
                        Case DataHelper.BullBearBehavior3Options.Bullish
                            ' Long entries are priced at the bar's Low and short entries at its
                            ' High, both dated with the bar.
                            Output.Data.Add(New SignalOutputItem(HistoricalDataPointItem.Low, HistoricalDataPointItem.Date, SignalOutputItem.EnumSignalType.EnterLong))
                        Case DataHelper.BullBearBehavior3Options.Bearish
                            Output.Data.Add(New SignalOutputItem(HistoricalDataPointItem.High, HistoricalDataPointItem.Date, SignalOutputItem.EnumSignalType.EnterShort))
                        Case DataHelper.BullBearBehavior3Options.Neutral
                            'nope
                    End Select
                End If

            Next

            Process(Output, e)

        End If

        Return Output

    End Function

    ''' <summary>
    ''' Shifts the metric level by the offset, reads the candle's chosen trigger price and checks it
    ''' against When. Only a passing check yields a direction, and GenerateSignals decides which
    ''' one.
    ''' </summary>
    Private Function Behavior(ByVal Value As Decimal, ByVal Candle As HistoricalDataPoint, ByVal [Input] As AboveBelowIntradayMetricsInput, ByVal Quote As Quote) As DataHelper.BullBearBehavior3Options

        Dim IsValid As Boolean
        Dim Level As Decimal = Value
        ' The amount MarketMath.GetOffsetPrice returns for this offset and unit is added to the
        ' level; for example, level 100 with a returned 0.5 becomes 100.5.
        Level += Abstracts.MarketMath.GetOffsetPrice(Level, [Input].Offset, [Input].Offset_Unit, Quote)
        Dim TriggerPrice As Decimal = Candle.GetPricePointValue([Input].Trigger_Price)

        Select Case [Input].[When]

            ' Above passes only when the trigger price is strictly over the level: with level
            ' 100.5, a close of 101 passes and a close of 100.5 does not. Below is the mirror
            ' case.
            Case DataHelper.EnumLevelAboveBelowType.Above
                IsValid = Level < TriggerPrice

            Case DataHelper.EnumLevelAboveBelowType.Below
                IsValid = Level > TriggerPrice

        End Select

        ' Any other When value leaves IsValid False, and any GenerateSignals value other than Buy
        ' or Sell falls through; both cases end as Neutral.
        If IsValid Then

            Select Case [Input].GenerateSignals

                Case SignalOutputItem.EnumSignalMinimalTypes.Buy
                    Return DataHelper.BullBearBehavior3Options.Bullish

                Case SignalOutputItem.EnumSignalMinimalTypes.Sell
                    Return DataHelper.BullBearBehavior3Options.Bearish

            End Select

        End If

        Return DataHelper.BullBearBehavior3Options.Neutral

    End Function

#End Region

#End Region

End Class


#End Region

#End Region

#End Region

#End Region
