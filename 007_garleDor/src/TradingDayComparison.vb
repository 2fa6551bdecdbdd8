' Quote-signal add-ins that each read a live quote for the input symbol and emit a configured
' signal type, or x when no condition holds. Each GetData follows the same path: validate the
' input, copy its errors into the output and return early when invalid, fetch the quote, then
' report "Data not ready!" unless IsDataReady holds. The day comparison also loads a historical
' daily bar, while the spread and previous-close classes compare the last trade or Change against
' fixed references. The two range-bias classes set a Friend focus on a shared input and delegate
' to SharedRatioAddin, which maps a ratio or bias to Buy or Sell through two thresholds and
' optional raw-value bounds.
Imports System.ComponentModel, System.ComponentModel.DataAnnotations, System.Runtime.Serialization
Imports garleDor.Abstracts, garleDor.Addin
#Region "Trading Day Comparison"
''' <summary>
''' Calculates if a stock is trading at a higher or lower price than a particular day in history.
''' </summary>
''' <remarks>
''' This signal is derived by first finding the daily bar for the given symbol using the date category and then reading the OHLC value using the price type property.
''' Then the current quote is read and compared to the historical day.
''' When the current price meets the selected condition the selected signal emits.
''' </remarks>
<Serializable()> Public NotInheritable Class TradingDayComparison
    Inherits QuoteSignalBase
    ''' <summary>
    ''' Cache for the metadata built by AddinInfo; it stays Nothing until the first read, after
    ''' which the same instance is returned for this object.
    ''' </summary>
    Private _AddinClassInfo As AddinClassInfo
    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get
            If _AddinClassInfo Is Nothing Then '7/7/2015 added optimzation during release cycle so developers wont have to guess
                _AddinClassInfo = New AddinClassInfo With {
                .Title = "[i] Trading Day Comparison",
                .Description = "Signals buy / sell  based on how current day is trading when compared to selected day.",
                .UniqueGUID = "760C7F4A-0360-4FA1-A6FE-07AF44692D3C",
                .AddinType = AddinClassInfo.EnumAddinType.QuoteSignals,
                .Released = New Date(2013, 11, 11),
                .Version = "1.0.0.0"}
            End If
            Return _AddinClassInfo
        End Get
    End Property
    ''' <summary>
    ''' Processes the function as defined by the developer.
    ''' </summary>
    ''' <param name="e">The information being passed from the dialog.</param>
    Public Function GetData(ByVal e As TradingDayComparisonInput) As QuoteSignalOutput
        ' The output starts at the x signal type, so early returns and the not-ready path report x
        ' unless a condition below replaces it.
        Dim Output = New QuoteSignalOutput
        Output.Data.SignalType = Addin.SignalOutputItem.EnumSignalType.x
        ' When validation fails, the input's own errors are copied; if that leaves the list empty
        ' a generic message is added, so a rejected call still returns an error.
        If Not e.IsValid Then
            Output.Errors.Clear()
            Output.Errors.Add(e.Errors)
            If Not Output.Errors.HasErrors Then
                Output.Errors.Add("Check input")
            End If
            Return Output
        End If
        ' Steps back Days_Back trading days from the current clock time, optionally skipping
        ' weekends, to choose the historical day whose daily bar is the reference.
        Dim dt = MarketMath.GetPreviousTradingDay(Now(), e.Days_Back, e.Avoid_Weekends)
        Dim DayBar = e.garleDor.Data.GetOHLCSummary(e.Symbol, dt)
        Dim Q = e.garleDor.Data.Quote(e.Symbol)
        ' An Open of zero or less is treated as a missing bar; the comparison needs both the bar
        ' and a ready live quote, otherwise the error is reported and the signal stays x.
        If DayBar.Open > 0 AndAlso Q.IsDataReady Then
            Dim Signal As Addin.SignalOutputItem.EnumSignalType = e.This_Signals
            ' Price_Type picks which OHLC point of the bar is the reference, e.g. if it selects a
            ' close of 25.40, a last trade of 25.10 meets Below and 25.60 meets Above.
            Dim value = DayBar.GetPricePointValue(e.Price_Type)
            ' Both comparisons are strict, so a last trade exactly equal to the reference gives x
            ' for either condition.
            Select Case e.When
                Case TradingDayComparisonInput.EnumSignalConditions.Below
                    If Q.lastTrade < value Then
                        Signal = e.This_Signals
                    Else
                        Signal = Addin.SignalOutputItem.EnumSignalType.x
                    End If
                Case TradingDayComparisonInput.EnumSignalConditions.Above
                    If Q.lastTrade > value Then
                        Signal = e.This_Signals
                    Else
                        Signal = Addin.SignalOutputItem.EnumSignalType.x
                    End If
            End Select
            Output.Data.SignalType = Signal
        Else
            Output.Errors.Add("Data not ready!")
        End If
        Return Output
    End Function
End Class
''' <summary>
''' Input for TradingAboveClose; Offset shifts the threshold that the quote's Change is measured
''' against, and Symbol is overridden only to mark it non-bindable.
''' </summary>
<Serializable()> Public NotInheritable Class TradingAboveBelowCloseInput
    Inherits QuoteSignalInput
    ''' <summary>Offset</summary>
    <Display(Description:="Amount to offset from target value. Positive and negative numbers are valid")>
    Public Property Offset As Decimal = 0.0

    ''' <summary>When Above Close</summary>
    <Display(Description:="Specifies the type of signal to emit when trading above previous close.")>
    Public Property When_Above_Close As Addin.SignalOutputItem.EnumSignalType = Addin.SignalOutputItem.EnumSignalType.Buy

    ''' <summary>When Below Close</summary>
    <Display(Description:="Specifies the type of signal to emit when trading below previous close.")>
    Public Property When_Below_Close As Addin.SignalOutputItem.EnumSignalType = Addin.SignalOutputItem.EnumSignalType.Sell
    <Bindable(False)>
    Public Overrides Property Symbol As String
End Class
''' <summary>
''' Calculates if a quote is trading above its previous closing price.
''' </summary>
<Serializable()> Public NotInheritable Class TradingAboveClose
    Inherits QuoteSignalBase

    ''' <summary>
    ''' Unlike the cached variants, this builds a new metadata object on every read.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get
            Dim Output = New AddinClassInfo With {.Title = "[i] Trading Above / Below Previous Close",
                .Description = "Signals buy / sell when trading above or below closing price.",
                .UniqueGUID = "B911F9CE-4401-46F0-BA4D-CF69BF8C7434",
                .AddinType = AddinClassInfo.EnumAddinType.QuoteSignals,
                .Released = New Date(2013, 6, 28),
                .Version = "2.0.0.0",
                .QuickInfoURL = "http://docs.signals.example/Help/Manual/Strategy_Reference/_Quote_Signals/20_Trading_Above_ Below_Close.htm"}
            Return Output
        End Get
    End Property

    ''' <summary>
    ''' Processes the function as defined by the developer.
    ''' </summary>
    Public Function GetData(ByVal e As TradingAboveBelowCloseInput) As QuoteSignalOutput
        Dim Output = New QuoteSignalOutput
        Output.Data.SignalType = Addin.SignalOutputItem.EnumSignalType.x
        If Not e.IsValid Then
            Output.Errors.Clear()
            Output.Errors.Add(e.Errors)
            If Not Output.Errors.HasErrors Then
                Output.Errors.Add("Check input")
            End If
            Return Output
        End If
        Dim q = e.garleDor.Data.Quote(e.Symbol)
        If q.IsDataReady Then
            Dim Signal = Addin.SignalOutputItem.EnumSignalType.x
            ' cond is fixed True, so each line below simply tests its comparison, and the two
            ' cannot both hold. With Offset 0.50: Change 0.80 emits When_Above_Close, Change 0.20
            ' emits When_Below_Close, and Change exactly 0.50 leaves x.
            Dim cond = True
            If cond = (q.Change > e.Offset) Then Signal = e.When_Above_Close
            If cond = (q.Change < e.Offset) Then Signal = e.When_Below_Close
            Output.Data.SignalType = Signal
        Else
            Output.Errors.Add("Data not ready!")
        End If
        Return Output
    End Function

End Class
#End Region
#Region "Trading between Spread"
''' <summary>
''' Input for TradingBelowSpread; Signals is the type emitted when the last trade sits under both
''' bid and ask, defaulting to Buy.
''' </summary>
<Serializable()> Public NotInheritable Class TradingBelowSpreadInput
    Inherits QuoteSignalInput
    ''' <summary>Signals</summary>
    <Display(Description:="Specifies the type of signal to emit when trading below bidding and asking price.")>
    Public Property Signals As Addin.SignalOutputItem.EnumSignalType = Addin.SignalOutputItem.EnumSignalType.Buy

End Class
''' <summary>
''' Emits the chosen signal when the current quote's last trade is below both its bid and its ask
''' price.
''' </summary>
<Serializable()> Public NotInheritable Class TradingBelowSpread
    Inherits QuoteSignalBase

    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get
            Dim Output = New AddinClassInfo With {.Title = "[i] Trading Below Spread",
                .Description = "Signals buy / sell when trading below bidding and asking price.",
                .UniqueGUID = "7877B0AB-46F1-4521-8B02-2DC2CA30DBBE",
                .AddinType = AddinClassInfo.EnumAddinType.QuoteSignals,
                .Released = New Date(2013, 6, 17),
                .QuickInfoURL = "http://docs.signals.example/Help/Manual/Strategy_Reference/_Quote_Signals/20_Trading_Below_Spread.htm"}
            Return Output
        End Get
    End Property

    ''' <summary>
    ''' Processes the function as defined by the developer.
    ''' </summary>
    Public Function GetData(ByVal e As TradingBelowSpreadInput) As QuoteSignalOutput
        Dim Output = New QuoteSignalOutput
        Output.Data.SignalType = Addin.SignalOutputItem.EnumSignalType.x
        If Not e.IsValid Then
            Output.Errors.Clear()
            Output.Errors.Add(e.Errors)
            If Not Output.Errors.HasErrors Then
                Output.Errors.Add("Check input")
            End If
            Return Output
        End If
        Dim q = e.garleDor.Data.Quote(e.Symbol)
        If q.IsDataReady Then
            ' Both sides must strictly exceed the last trade; e.g. bid 10.00, ask 10.05, last 9.98
            ' signals, while last 10.00 does not. Otherwise the initial x remains.
            If (q.ask > q.lastTrade) AndAlso (q.bid > q.lastTrade) Then Output.Data.SignalType = e.Signals
        Else
            Output.Errors.Add("Data not ready!")
        End If
        Return Output
    End Function

End Class
#End Region
#Region "Trading above Spread"
''' <summary>
''' TradingAboveSpreadInput
''' </summary>
<Serializable()> Public NotInheritable Class TradingAboveSpreadInput
    Inherits QuoteSignalInput
    ''' <summary>Signals</summary>
    <Display(Description:="Specifies the type of signal to emit when trading above bidding and asking price.")>
    Public Property Signals As Addin.SignalOutputItem.EnumSignalType = Addin.SignalOutputItem.EnumSignalType.Sell

End Class
''' <summary>
''' Mirror of TradingBelowSpread: signals when the last trade is above both bid and ask, and its
''' input defaults to Sell.
''' </summary>
<Serializable()> Public NotInheritable Class TradingAboveSpread
    Inherits QuoteSignalBase

    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get
            Dim Output = New AddinClassInfo With {.Title = "[i] Trading Above Spread",
                .Description = "Signals buy / sell when trading above bidding and asking price.",
                .UniqueGUID = "47BF1F2B-9AD8-4CE9-B806-A558A08106B0",
                .AddinType = AddinClassInfo.EnumAddinType.QuoteSignals,
                .Released = New Date(2013, 6, 17),
                .QuickInfoURL = "http://docs.signals.example/Help/Manual/Strategy_Reference/_Quote_Signals/20_Trading_Above_Spread.htm"}
            Return Output
        End Get
    End Property

    ''' <summary>
    ''' Processes the function as defined by the developer.
    ''' </summary>
    Public Function GetData(ByVal e As TradingAboveSpreadInput) As QuoteSignalOutput
        Dim Output = New QuoteSignalOutput
        Output.Data.SignalType = Addin.SignalOutputItem.EnumSignalType.x
        If Not e.IsValid Then
            Output.Errors.Clear()
            Output.Errors.Add(e.Errors)
            If Not Output.Errors.HasErrors Then
                Output.Errors.Add("Check input")
            End If
            Return Output
        End If
        Dim q = e.garleDor.Data.Quote(e.Symbol)
        If q.IsDataReady Then
            ' Bid and ask must both be strictly below the last trade; e.g. bid 10.00, ask 10.05,
            ' last 10.07 signals, last 10.05 does not.
            If (q.ask < q.lastTrade) AndAlso (q.bid < q.lastTrade) Then Output.Data.SignalType = e.Signals
        Else
            Output.Errors.Add("Data not ready!")
        End If
        Return Output
    End Function
End Class
#End Region
#Region "PriceBidAskBias"

''' <summary>
''' Range-bias signal on the quote's bid/ask bias; beyond cached metadata it only routes its input
''' to the shared ratio calculation.
''' </summary>
<Serializable()> Public NotInheritable Class PriceBidAskBias
    Inherits QuoteSignalBase
    Private _AddinClassInfo As AddinClassInfo
    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get
            If _AddinClassInfo Is Nothing Then '7/7/2015 added optimzation during release cycle so developers wont have to guess
                _AddinClassInfo = New AddinClassInfo With {
                .Title = "[i] Price (Bid / Ask) Range Bias",
                .Description = "Signals buy or sell based on intra-day price in comparison to bid and ask prices.",
                .UniqueGUID = "16072422-4A95-4DD3-9DEA-1EAF50C8EEE0",
                .AddinType = AddinClassInfo.EnumAddinType.QuoteSignals,
                .Released = New Date(2013, 6, 5),
                .QuickInfoURL = "http://docs.signals.example/Help/Manual/Strategy_Reference/_Quote_Signals/20_Price_Bid_Ask_Range_Bias.htm" _
            }
            End If
            Return _AddinClassInfo
        End Get
    End Property

    ''' <summary>
    ''' Focus is written onto the caller's input object before delegating, so that same
    ''' SharedRatioInput carries the PriceBidAskBias focus afterwards.
    ''' </summary>
    Public Function GetData(e As SharedRatioInput) As QuoteSignalOutput
        e.Focus = SharedRatioInput.EnumFocus.PriceBidAskBias
        Return SharedRatioAddin.GetData(e)
    End Function

End Class

''' <summary>
''' PriceHighLowBias
''' </summary>
<Serializable()> Public NotInheritable Class PriceHighLowBias
    Inherits QuoteSignalBase
    Private _AddinClassInfo As AddinClassInfo
    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get
            If _AddinClassInfo Is Nothing Then '7/7/2015 added optimzation during release cycle so developers wont have to guess
                _AddinClassInfo = New AddinClassInfo With {
                .Title = "[i] Price (High / Low) Range Bias",
                .Description = "Signals buy or sell based on intra-day price in comparison to low and high prices.",
                .UniqueGUID = "B9266CAE-3E83-4646-84EF-F2C54295DAC1",
                .AddinType = AddinClassInfo.EnumAddinType.QuoteSignals,
                .Released = New Date(2013, 6, 5),
                .QuickInfoURL = "http://docs.signals.example/Help/Manual/Strategy_Reference/_Quote_Signals/20_Price_High_Low_Range_Bias.htm" _
}
            End If
            Return _AddinClassInfo
        End Get
    End Property


    ''' <summary>
    ''' Same delegation as PriceBidAskBias but selecting the quote's PriceRangeBias value; the focus
    ''' field on the passed input is overwritten.
    ''' </summary>
    Public Function GetData(e As SharedRatioInput) As QuoteSignalOutput
        e.Focus = SharedRatioInput.EnumFocus.PriceRangeBias
        Return SharedRatioAddin.GetData(e)
    End Function
End Class

#End Region

#Region "SharedRatio"

''' <summary>
''' Shared input for the ratio and bias signals. Focus chooses which quote value is tested, the two
''' range properties set the Buy and Sell thresholds, and Minimum and Maximum bound the raw value
''' (size or last trade), not the percentage, with zero disabling either bound.
''' </summary>
<Serializable()>
Public NotInheritable Class SharedRatioInput
    Inherits QuoteSignalInput
    Public Enum EnumFocus
        bidSize
        askSize
        PriceRangeBias
        PriceBidAskBias
    End Enum
    ''' <summary>
    ''' Friend, so only code in this assembly such as the bias classes sets it; an input never
    ''' changed keeps the bidSize focus.
    ''' </summary>
    Friend Focus As EnumFocus = EnumFocus.bidSize
    ''' <summary>Mininum</summary>
    <Display(Description:="Minimum value. Zero denotes no minimum.")>
    Public Property Minimum As Int32 = 0
    ''' <summary>Maximum</summary>
    <Display(Description:="Maximum value. Zero denotes no maximum.")>
    Public Property Maximum As Int32 = 0

    ''' <summary>Bullish Range</summary>
    <Display(Description:="Specifies a percentage value equal to or greater than that indicates a bullish environment. Decimals and values from 0 to 100 are valid. Zero denotes no bullish value will be calculated.")>
    Public Property Bullish_Range As Decimal
        Get
            Return _Bullish_Range
        End Get
        Set(value As Decimal)
            ' The setter clamps into 0 to 100, e.g. 150 becomes 100 and -5 becomes 0; a stored
            ' zero turns off the Buy test in SharedRatioAddin.
            If value > 100 Then
                value = 100
            End If
            If value < 0 Then
                value = 0
            End If
            _Bullish_Range = value
        End Set
    End Property
    ''' <summary>
    ''' A default of 50 for both ranges means a value above 50 buys and below 50 sells, with exactly
    ''' 50 giving x.
    ''' </summary>
    Private _Bullish_Range As Decimal = 50

    ''' <summary>Bearish Range</summary>
    <Display(Description:="Specifies a percentage value equal to or less than that indicates a bearish environment. Decimals and values from 0 to 100 are valid. Zero denotes no bearish value will be calculated.")>
    Public Property Bearish_Range As Decimal
        Get
            Return _Bearish_Range
        End Get
        Set(value As Decimal)
            ' Clamped the same way as Bullish_Range; a stored zero turns off the Sell test.
            If value > 100 Then
                value = 100
            End If
            If value < 0 Then
                value = 0
            End If
            _Bearish_Range = value
        End Set
    End Property
    Private _Bearish_Range As Decimal = 50


    Public Overrides ReadOnly Property SubTitle() As String
        Get
            ' With symbol XYZ and default ranges this yields "XYZ blr(50) brr(50)"; Trim drops the
            ' leading space when Symbol is empty.
            Return (Symbol & String.Format(" blr({0}) brr({1})", Bullish_Range, Bearish_Range)).Trim
        End Get
    End Property

    ''' <summary>
    ''' Adds no checks of its own; the error list is cleared first, so earlier errors are discarded
    ''' before the result is read.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        Me.Errors.Clear()
        Return Not Me.Errors.HasErrors
    End Function
End Class

''' <summary>
''' SharedRatio
''' </summary>
<Serializable()>
Public NotInheritable Class SharedRatioAddin
    ''' <summary>
    ''' Computes one value for the selected focus, turns it into Buy or Sell through the two
    ''' thresholds, then cancels the signal when the raw value breaks Minimum or Maximum. On the
    ''' ready path Output.Data.Value carries the computed value, including -1 when no ratio could be
    ''' formed.
    ''' </summary>
    Public Shared Function GetData(e As SharedRatioInput) As QuoteSignalOutput
        Dim Output = New QuoteSignalOutput
        If Not e.IsValid Then
            Output.Errors.Clear()
            Output.Errors.Add(e.Errors)
            If Not Output.Errors.HasErrors Then
                Output.Errors.Add("Check input")
            End If
            Return Output
        End If
        Dim Q = e.garleDor.Data.Quote(e.Symbol)
        ' value starts at -1 as a marker for no ratio, and the threshold step skips negative
        ' values, so a quote with zero bid and ask size yields x and Value -1.
        Dim value As Decimal = -1, v As Decimal = 0
        If Q.IsDataReady Then
            Dim Signal = Addin.SignalOutputItem.EnumSignalType.x
            Select Case e.Focus
                Case SharedRatioInput.EnumFocus.PriceRangeBias
                    value = Q.PriceRangeBias
                    v = Q.lastTrade
                Case SharedRatioInput.EnumFocus.PriceBidAskBias
                    value = Q.PriceBidAskBias
                    v = Q.lastTrade
                Case SharedRatioInput.EnumFocus.askSize
                    ' Ask share of total displayed size, e.g. askSize 300 and bidSize 100 give 300
                    ' / 400 * 100 = 75; the zero-sum guard avoids dividing by zero.
                    If (Q.askSize + Q.bidSize) <> 0 Then value = ((Q.askSize) / (Q.askSize + Q.bidSize)) * 100
                    v = Q.askSize
                Case SharedRatioInput.EnumFocus.bidSize
                    ' Bid share of the same total; with those sizes it gives 25.
                    If (Q.askSize + Q.bidSize) <> 0 Then value = ((Q.bidSize) / (Q.askSize + Q.bidSize)) * 100
                    v = Q.bidSize
            End Select


            ' Sell is tested after Buy, so with overlapping ranges (Bullish 30, Bearish 70, value
            ' 50) Sell wins. With defaults, a 75 ask share emits Buy and 25 emits Sell; both tests
            ' are strict.
            If value >= 0 Then
                If value > e.Bullish_Range AndAlso e.Bullish_Range > 0 Then
                    Signal = Addin.SignalOutputItem.EnumSignalType.Buy
                End If
                If value < e.Bearish_Range AndAlso e.Bearish_Range > 0 Then
                    Signal = Addin.SignalOutputItem.EnumSignalType.Sell
                End If
            End If

            ' Bounds apply to v, the raw size or last trade, only once a signal was chosen; v is
            ' rounded to a whole number when passed as Int64, so a last trade of 12.7 is tested as
            ' 13.
            If Signal <> Addin.SignalOutputItem.EnumSignalType.x Then
                If Not MeetsMinimum(e.Minimum, v) Then Signal = Addin.SignalOutputItem.EnumSignalType.x
                If Not MeetsMaximum(e.Maximum, v) Then Signal = Addin.SignalOutputItem.EnumSignalType.x
            End If
            Output.Data.Value = value
            Output.Data.SignalType = Signal
        Else
            Output.Errors.Add("Data not ready!")
        End If
        Return Output
    End Function

    ''' <summary>
    ''' Inclusive lower bound: with m 500, s 500 passes and s 499 fails, while m 0 means no bound.
    ''' </summary>
    Friend Shared Function MeetsMinimum(m As Int32, s As Int64) As Boolean
        If m = 0 Then Return True
        If s < m Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Inclusive upper bound, with zero likewise meaning unbounded; m 1000 accepts s 1000 and
    ''' rejects s 1001.
    ''' </summary>
    Friend Shared Function MeetsMaximum(m As Int32, s As Int64) As Boolean
        If m = 0 Then Return True
        If s > m Then Return False
        Return True
    End Function
End Class

#End Region
