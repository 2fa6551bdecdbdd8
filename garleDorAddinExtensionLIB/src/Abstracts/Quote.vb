Imports System.Globalization

Namespace Abstracts

    ''' <summary>
    ''' A symbol's current market data: last trade, bid and ask with sizes, the day's figures, and
    ''' for options the underlier, strike, type and expiration (OCC symbology: ROOT YYMMDD C/P
    ''' strike x 1000 in eight digits).
    ''' </summary>
    <Serializable()> Public Class Quote
        Inherits SubscriptionObject

        Public Enum EnumChangeState
            Unchanged
            Increasing
            Decreasing
        End Enum

        ''' <summary>The kind of instrument; the first values match the product lookup's security types (na, EQ, INDX, MF).</summary>
        Public Enum EnumType
            Standard = 0
            Stock = 1
            [Option] = 2
            Index = 3
            Fund = 4
            ETF = 5
            Future = 6
            Forex = 7
            Real_Tick_Data = 8
            Gemini_Bar_Data = 9
            syn = 10
            Equity = Stock
            STK = Stock
            OPT = [Option]
            secopt = [Option]
            Option_ = [Option]
            IND = Index
            INDX = Index
            Index_Quote = Index
        End Enum

        Public Property symbol As String
        Public Property companyName As String
        Public Property symbolDesc As String
        Public Property type As EnumType = EnumType.Stock
        Private _lastTrade As Decimal
        Private _dirLast As EnumChangeState

        ''' <summary>The last trade's price; a new price that differs from the one before sets dirLast.</summary>
        Public Property lastTrade As Decimal
            Get
                Return _lastTrade
            End Get
            Set(value As Decimal)
                If _lastTrade <> 0 AndAlso value <> 0 AndAlso value <> _lastTrade Then _dirLast = If(value > _lastTrade, EnumChangeState.Increasing, EnumChangeState.Decreasing)
                _lastTrade = value
            End Set
        End Property

        ''' <summary>The direction of the last trade against the one before it (Unchanged until the price first moves).</summary>
        Public ReadOnly Property dirLast As EnumChangeState
            Get
                Return _dirLast
            End Get
        End Property

        ''' <summary>The option's open contracts.</summary>
        Public Property openInterest As Long
        Public Property bid As Decimal
        Public Property ask As Decimal
        Public Property bidSize As Long
        Public Property askSize As Long
        Public Property open As Decimal
        Public Property high As Decimal
        Public Property low As Decimal
        Public Property prevClose As Decimal
        Public Property high52 As Decimal
        Public Property low52 As Decimal
        Public Property volume As Long
        Public Property lowBid As Decimal
        Public Property lowAsk As Decimal
        Public Property highBid As Decimal
        Public Property highAsk As Decimal
        Public Property bidTime As DateTime
        Public Property askTime As DateTime
        Public Property prevDayVolume As Long
        Public Property eps As Decimal
        Public Property beta As Decimal
        ''' <summary>The quote's currency code as the brokers take it; the desk trades US markets.</summary>
        Public Property Currency As String = "USD"

        ''' <summary>The day's volume (volume).</summary>
        Public Property totalVolume As Long
            Get
                Return volume
            End Get
            Set(value As Long)
                volume = value
            End Set
        End Property

        ''' <summary>The last trade's price (lastTrade).</summary>
        Public ReadOnly Property LastPrice As Decimal
            Get
                Return lastTrade
            End Get
        End Property

        ''' <summary>Data that add-ins serve (tick or bar data), not the broker's feed.</summary>
        Public ReadOnly Property IsCustomRoutedQuote As Boolean
            Get
                Return type = EnumType.Real_Tick_Data OrElse type = EnumType.Gemini_Bar_Data
            End Get
        End Property

        ''' <summary>Whether an order can be placed on the quote: a symbol that is not an index and not add-in data.</summary>
        Public Function CanOrder() As Boolean
            Return Not String.IsNullOrWhiteSpace(symbol) AndAlso type <> EnumType.Index AndAlso Not IsCustomRoutedQuote
        End Function

        ''' <summary>Whether q is a quote of the same symbol.</summary>
        Public Overloads Function CompareTo(q As Quote) As Boolean
            Return IsTheSame(q)
        End Function

        Public Function GetSystemStateReportItem() As SystemStateReportItem
            Dim r As New SystemStateReportItem(symbol, lastTrade)
            r.Add(New SystemStateReportItem("Data ready", IsDataReady))
            r.Add(New SystemStateReportItem("Time", [DateTime]))
            Return r
        End Function
        Public Property [DateTime] As DateTime
        Public Property MinTick As Decimal = 0.01D
        Public Property Multiplier As Decimal = 1D
        Public Property PendingApproval As Boolean
        ''' <summary>Whether the quote came through a provider's update at least once.</summary>
        Public Property ProcessedOnce As Boolean

        Public Sub SetProcessedOnce(Value As Boolean)
            ProcessedOnce = Value
        End Sub

        Public Property optionUnderlier As String
        Public Property strikePrice As Decimal
        Public Property OptionType As OptionChainBase.EnumchainType
        Public Property expirationYear As Integer
        Public Property expirationMonth As Integer
        Public Property expirationDay As Integer

        Public Sub New()
        End Sub

        ''' <summary>A quote read back from its saved element (Save or SaveMinimum).</summary>
        Public Sub New(e As XElement)
            Load(e)
        End Sub

        ''' <summary>A quote of the symbol; an on-demand symbol ("iqd.…") is add-in bar data.</summary>
        Public Sub New(symbol As String)
            Me.symbol = symbol
            If IsOnDemandSymbol(symbol) Then type = EnumType.Gemini_Bar_Data
        End Sub

        Public Sub New(symbol As String, type As EnumType)
            Me.symbol = symbol
            Me.type = type
        End Sub

        ''' <summary>A standard quote of the data route that the asking context (the master) runs on.</summary>
        Public Sub New(symbol As String, e As Interfaces.IDataSourceContext)
            Me.New(symbol, EnumType.Standard, e)
        End Sub

        ''' <summary>A quote of the data route (live, simulation ...) that the asking context runs on.</summary>
        Public Sub New(symbol As String, type As EnumType, e As Interfaces.IDataSourceContext)
            Me.New(symbol, type)
            If e IsNot Nothing Then DataSourceRoute = e.DataSourceRoute
        End Sub

        Public ReadOnly Property mid As Decimal
            Get
                Return (bid + ask) / 2D
            End Get
        End Property

        ''' <summary>Last trade less the previous close.</summary>
        Public ReadOnly Property Change As Decimal
            Get
                Return If(prevClose = 0 OrElse lastTrade = 0, 0D, lastTrade - prevClose)
            End Get
        End Property

        ''' <summary>The change since the previous close in percent ((last trade - previous close) / previous close * 100).</summary>
        Public ReadOnly Property ChangePCTN As Decimal
            Get
                Return If(lastTrade = 0, 0D, MarketMath.PercentageChangeNoRounding(prevClose, lastTrade))
            End Get
        End Property

        ''' <summary>A new last trade or previous close (as the pool copies a provider's quote in) also changes Change, ChangePCTN and dirLast, which the grids show.</summary>
        Public Overrides Sub NotifyChange(propertyName As String)
            MyBase.NotifyChange(propertyName)
            If propertyName = "lastTrade" OrElse propertyName = "prevClose" Then
                For Each n In {"Change", "ChangePCTN", "dirLast"} : MyBase.NotifyChange(n) : Next
            End If
        End Sub

        ''' <summary>Today's open less the previous close.</summary>
        Public ReadOnly Property OpeningGap As Decimal
            Get
                Return If(prevClose = 0 OrElse open = 0, 0D, open - prevClose)
            End Get
        End Property

        ''' <summary>Where the last trade stands in the spread: -1 at the bid, 1 at the ask.</summary>
        Public ReadOnly Property PriceBidAskBias As Decimal
            Get
                If ask <= bid Then Return 0D
                Return Math.Max(-1D, Math.Min(1D, (lastTrade - mid) / ((ask - bid) / 2D)))
            End Get
        End Property

        ''' <summary>Where the last trade stands in the day's range: -1 at the low, 1 at the high.</summary>
        Public ReadOnly Property PriceRangeBias As Decimal
            Get
                If high <= low Then Return 0D
                Return (lastTrade - low) / (high - low) * 2D - 1D
            End Get
        End Property

        Public ReadOnly Property IsOption As Boolean
            Get
                Return type = EnumType.Option OrElse Not String.IsNullOrEmpty(optionUnderlier)
            End Get
        End Property

        ''' <summary>Set by the provider once the quote holds the market's data.</summary>
        Public Property IsDataReady As Boolean

        Public Property numTrades As Long

        ''' <summary>The first price that is set, looking at the last trade, then the bid, then the ask.</summary>
        Public Function GetFirstPriceAboveZeroOfLast_Bid_ASk() As Decimal
            Return {lastTrade, bid, ask}.FirstOrDefault(Function(p) p > 0)
        End Function

        ''' <summary>The option as people read it, e.g. "AAPL Jan 17 2015 100 Call".</summary>
        Public Function GetOptionDisplayName() As String
            Return String.Format(CultureInfo.InvariantCulture, "{0} {1:MMM dd yyyy} {2:0.##} {3}", optionUnderlier, GetExpiration(), strikePrice,
                                 If(OptionType = OptionChainBase.EnumchainType.Put, "Put", "Call"))
        End Function

        Private Shared ReadOnly IndexSymbols As String() = {"$DJI", "DJI", "$COMPX", "$COMP", "NASD", "$SPX", "SPX"}

        ''' <summary>Whether the symbol is one of the Dow, Nasdaq composite or S&amp;P 500 index symbols.</summary>
        Public Shared Function IsDowNasdaqSPXSymbol(s As String) As Boolean
            Return s IsNot Nothing AndAlso IndexSymbols.Contains(s.Trim.ToUpperInvariant)
        End Function

        ''' <summary>Whether the symbol names an on-demand add-in's data ("iqd.", the add-in's short ID, then its input, e.g. "iqd.qdl.DB/SET&amp;limit=100").</summary>
        Public Shared Function IsOnDemandSymbol(s As String) As Boolean
            Return s IsNot Nothing AndAlso s.Trim.StartsWith("iqd.", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>Sets the kind of instrument from the symbol: an OCC option symbol, an index, an on-demand add-in's bars, or else a stock; an empty symbol is not ready.</summary>
        Public Sub SetFromSymbol(s As String)
            If String.IsNullOrWhiteSpace(s) Then
                IsDataReady = False
            ElseIf Not ConvertFromOptionSymbology(s) Then
                symbol = s.Trim
                If IsDowNasdaqSPXSymbol(symbol) Then type = EnumType.Index
                If IsOnDemandSymbol(symbol) Then type = EnumType.Gemini_Bar_Data
            End If
        End Sub

        ''' <summary>Sets the contract size (100 for options) and the price increment from the price.</summary>
        Public Sub ApplyFinalSettings()
            If IsOption Then
                Multiplier = 100D
                MinTick = If(lastTrade < 3D, 0.05D, 0.1D)
            Else
                Multiplier = 1D
                MinTick = If(lastTrade > 0 AndAlso lastTrade < 1D, 0.0001D, 0.01D)
            End If
        End Sub

        ''' <summary>Just what identifies the quote (symbol and kind), to load into another quote object.</summary>
        Public Function SaveMinimum() As XElement
            Dim x = CreateNewXElement(Me)
            SaveAttribute(x, "symbol", symbol)
            SaveAttribute(x, "type", CInt(type).ToString)
            Return x
        End Function

        ''' <summary>Whether the quote has any price at all.</summary>
        Public Function IsAnyDataReady() As Boolean
            Return lastTrade > 0 OrElse bid > 0 OrElse ask > 0
        End Function

        Public Function GetPriceFromPriceType(e As CommonShared.EnumQuotePriceType) As Decimal
            Select Case e
                Case CommonShared.EnumQuotePriceType.Ask : Return ask
                Case CommonShared.EnumQuotePriceType.Bid : Return bid
                Case CommonShared.EnumQuotePriceType.Midpoint : Return mid
                Case CommonShared.EnumQuotePriceType.Midpoint_If_Last_is_Outside_Spread
                    Return If(lastTrade < bid OrElse lastTrade > ask, mid, lastTrade)
                Case CommonShared.EnumQuotePriceType.AvgPrice : Return GetAvgPrice()
                Case Else : Return lastTrade
            End Select
        End Function

        ''' <summary>The average of the last trade, bid and ask that are set.</summary>
        Public Function GetAvgPrice() As Decimal
            Dim p = {lastTrade, bid, ask}.Where(Function(v) v > 0).ToList
            Return If(p.Any, p.Average, 0D)
        End Function

        Public Shared Function GetAvgPrice(q As Quote) As Decimal
            Return If(q Is Nothing, 0D, q.GetAvgPrice())
        End Function

        ''' <summary>Quotes are the same when their symbols are.</summary>
        ''' <summary>The symbol, as IsTheSame compares quotes.</summary>
        Public Overrides ReadOnly Property RowID As String
            Get
                Return symbol
            End Get
        End Property

        Public Overrides Function IsTheSame(e As BaseAbstract) As Boolean
            Dim q = TryCast(e, Quote)
            Return q IsNot Nothing AndAlso CommonShared.StringEquals(q.symbol, symbol)
        End Function

        Public Sub SetExpiration(d As DateTime?)
            If d Is Nothing Then
                expirationYear = 0 : expirationMonth = 0 : expirationDay = 0
            Else
                expirationYear = d.Value.Year : expirationMonth = d.Value.Month : expirationDay = d.Value.Day
            End If
        End Sub

        Public Function GetExpiration() As DateTime
            If expirationYear = 0 Then Return Nothing
            Return New DateTime(expirationYear, expirationMonth, expirationDay)
        End Function

        Public Function OptionIsExpired() As Boolean
            Return IsOption AndAlso expirationYear > 0 AndAlso GetExpiration() < Now.Date
        End Function

        ''' <summary>The option's OCC symbol, e.g. AAPL150117C00100000.</summary>
        Public Function ToOptionSymbology() As String
            Return String.Format(CultureInfo.InvariantCulture, "{0}{1:yyMMdd}{2}{3:00000000}",
                                 If(optionUnderlier, "").Trim.ToUpperInvariant, GetExpiration(),
                                 If(OptionType = OptionChainBase.EnumchainType.Put, "P", "C"), Math.Round(strikePrice * 1000D))
        End Function

        Private Shared ReadOnly OccPattern As New Text.RegularExpressions.Regex("^(?<root>[A-Za-z.]{1,6})\s*(?<date>\d{6})(?<cp>[CPcp])(?<strike>\d{8})$")

        Public Shared Function IsOptionSymbology(s As String) As Boolean
            Return s IsNot Nothing AndAlso OccPattern.IsMatch(s.Trim)
        End Function

        ''' <summary>Reads underlier, expiration, type and strike from an OCC symbol; False when it isn't one.</summary>
        Public Function ConvertFromOptionSymbology(s As String) As Boolean
            If Not IsOptionSymbology(s) Then Return False
            Dim m = OccPattern.Match(s.Trim)
            symbol = s.Trim
            optionUnderlier = m.Groups("root").Value.ToUpperInvariant
            SetExpiration(DateTime.ParseExact(m.Groups("date").Value, "yyMMdd", CultureInfo.InvariantCulture))
            OptionType = If(m.Groups("cp").Value.ToUpperInvariant = "P", OptionChainBase.EnumchainType.Put, OptionChainBase.EnumchainType.Call)
            strikePrice = CDec(m.Groups("strike").Value) / 1000D
            type = EnumType.Option
            Return True
        End Function

        Public Function ConvertFromOptionSymbology() As Boolean
            Return ConvertFromOptionSymbology(symbol)
        End Function

    End Class

End Namespace
