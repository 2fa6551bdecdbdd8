Namespace Data

    ''' <summary>
    ''' A request for a symbol's price bars: the quote, the bar interval, the time span and the
    ''' dates it covers, and how the host treats the answer (append live quotes, save to disk).
    ''' </summary>
    <Serializable()> Public Class HistQuoteDataBaseRequest
        Inherits Abstracts.SubscriptionObject

        ''' <summary>
        ''' The bar size. Minute bars and longer have their length in minutes as value (so callers
        ''' can compute with it); second bars lie above SecondsBase. Saved files keep these numbers.
        ''' </summary>
        Public Enum EnumBarInterval
            MiniTick_1 = 1
            MiniTick_3 = 3
            MiniTick_5 = 5
            MiniTick_15 = 15
            MiniTick_30 = 30
            Hourly_60 = 60
            Daily_1 = 1440
            Weekly_7 = 10080
            Monthly_30 = 43200
            Yearly_364 = 524160
            Seconds_1 = 1000001
            Seconds_5 = 1000005
            Seconds_10 = 1000010
            Seconds_15 = 1000015
            Seconds_30 = 1000030
            Interval_1 = MiniTick_1
            OneMinute = MiniTick_1
            One_Minute = MiniTick_1
            Minute_Bar = MiniTick_1
            EveryMinute = MiniTick_1
            ThreeMinutes = MiniTick_3
            Min5 = MiniTick_5
            M5 = MiniTick_5
            FiveMinutes = MiniTick_5
            FifteenMinutes = MiniTick_15
            ThirtyMinutes = MiniTick_30
            Interval_60 = Hourly_60
            OneHour = Hourly_60
            Bar1D = Daily_1
            Daily = Daily_1
            Day1 = Daily_1
            OneDay = Daily_1
            Bar1W = Weekly_7
            Bar1M = Monthly_30
            Bar1Y = Yearly_364
            Sec1 = Seconds_1
        End Enum

        Public Const SecondsBase As Integer = 1000000

        Public Enum EnumBarTimeSpan
            None
            Today
            Day
            Year01
            Regular_Market_Hours_Only
            CustomDates_Intraday
            LiveCharting
            Seconds
            Minutes
            Hours
            Custom_Day
            Special_Defined_Period
            EveryMinute
            Previous_Day_25000
            Day_1 = Today
            Current_Day_1 = Today
        End Enum

        Public Enum EnumChartTypes
            Candlestick
            line
            close
            high
            low
            open
            Candle = Candlestick
        End Enum

        Private _ID As String
        ''' <summary>The chart's key (for the disk cache): set explicitly, or made from the request by GetID.</summary>
        Public Property ID As String
            Get
                Return If(_ID, GetID(Interval))
            End Get
            Set(value As String)
                _ID = value
            End Set
        End Property

        ''' <summary>The key of this chart at another bar interval: symbol, interval, time span and dates.</summary>
        Public Function GetID(e As EnumBarInterval) As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0}_{1}_{2}_{3:yyyyMMddHHmm}_{4:yyyyMMddHHmm}",
                                 If(Symbol, "").ToUpperInvariant, CInt(e), CInt(Time_Span), StartTime, EndTime)
        End Function
        Public Property Quote As New Abstracts.Quote
        Public Property Interval As EnumBarInterval = EnumBarInterval.MiniTick_5
        Public Property Time_Span As EnumBarTimeSpan = EnumBarTimeSpan.Today
        Public Property StartTime As DateTime
        Public Property EndTime As DateTime
        Public Property UseAutoTimeSpanForStartTime As Boolean = True
        Public Property UseAutoTimeSpanForEndTime As Boolean = True
        Public Property AppendsQuoteData As Boolean
        Public Property SaveChartToDisk As Boolean
        Public Property IgnoreRequest As Boolean
        ''' <summary>The kind of bar history the feed is asked for (the data feed's ATBarHistoryType, e.g. intraday).</summary>
        Public Property BarHistoryType As Integer
        ''' <summary>The bar interval (Interval).</summary>
        Public ReadOnly Property BarInterval As EnumBarInterval
            Get
                Return Interval
            End Get
        End Property

        ''' <summary>Which quote price streaming quotes add to the bars (Append).</summary>
        Public Property PriceBasis As Abstracts.CommonShared.EnumQuotePriceType
        ''' <summary>The data route and the (back-test) time the request is made in.</summary>
        Public Property DataSourceContext As New DataSourceContext
        ''' <summary>The symbol's quote is requested from the feed along with the bars.</summary>
        Public Property ProcessQuoteRequest As Boolean
        ''' <summary>Off a live route the times follow the data source context (SyncStartEndTimes).</summary>
        Public Property UseSyncStartEndTimeLogic As Boolean = True
        ''' <summary>How often the server failed this request.</summary>
        Public Property RequestCounter As Integer

        Public Sub IncrementRequestCounter()
            RequestCounter += 1
        End Sub

        Public Function ServerRequestIsOverLimit(Limit As Integer) As Boolean
            Return RequestCounter >= Limit
        End Function

        ''' <summary>
        ''' Takes the context: off the live route (the back-test; Practice is the live route) the request
        ''' covers the context's day up to its current time, so no bar after that time is asked for.
        ''' </summary>
        Public Sub SyncStartEndTimes(e As DataSourceContext)
            If e Is Nothing Then Exit Sub
            DataSourceContext.CopyFrom(e)
            If e.Route = Addin.AddInDataApplication.EnumDataSourceRoute.LIVE Then Exit Sub
            If e.CurrentDayStartTime <> Nothing Then StartTime = e.CurrentDayStartTime
            EndTime = e.CurrentTime
        End Sub

        Public Property Symbol As String
            Get
                Return If(Quote Is Nothing, Nothing, Quote.symbol)
            End Get
            Set(value As String)
                If Quote Is Nothing Then Quote = New Abstracts.Quote
                Quote.symbol = value
                ' A copy rebuilds its quote from the symbol alone: an on-demand symbol stays custom-routed.
                If Abstracts.Quote.IsOnDemandSymbol(value) Then Quote.type = Abstracts.Quote.EnumType.Gemini_Bar_Data
            End Set
        End Property

        ''' <summary>Whether the bars are shorter than a day.</summary>
        Public Function IsIntradayRequest() As Boolean
            Return Interval < EnumBarInterval.Daily_1 OrElse Interval > SecondsBase
        End Function

        ''' <summary>
        ''' Whether the request is done with: the engine served it or gave up on it (IgnoreRequest)
        ''' or it is marked for removal. Such a request no longer stands for data on its way, so
        ''' it is purged and a new one may be made.
        ''' </summary>
        Public Function IsExpired() As Boolean
            Return IgnoreRequest OrElse MarkedForRemoval
        End Function

        ''' <summary>
        ''' Makes the interval fit the time span, then sets the automatic times: a year of
        ''' intraday bars becomes daily bars, bars of a day or longer over a span of a day (or
        ''' less) become 5-minute bars; the end becomes now (EST) and the start follows the span.
        ''' Custom spans keep their times.
        ''' </summary>
        Public Overridable Sub NormalizeIntervalAndTimeSpan()
            Select Case Time_Span
                Case EnumBarTimeSpan.Year01
                    If IsIntradayRequest() Then Interval = EnumBarInterval.Daily_1
                Case EnumBarTimeSpan.Today, EnumBarTimeSpan.Day, EnumBarTimeSpan.Regular_Market_Hours_Only, EnumBarTimeSpan.CustomDates_Intraday,
                     EnumBarTimeSpan.LiveCharting, EnumBarTimeSpan.Custom_Day, EnumBarTimeSpan.Seconds, EnumBarTimeSpan.Minutes,
                     EnumBarTimeSpan.Hours, EnumBarTimeSpan.Previous_Day_25000
                    If Not IsIntradayRequest() Then Interval = EnumBarInterval.MiniTick_5
            End Select
            Select Case Time_Span
                Case EnumBarTimeSpan.None, EnumBarTimeSpan.Custom_Day, EnumBarTimeSpan.CustomDates_Intraday, EnumBarTimeSpan.Special_Defined_Period
                    Exit Sub
            End Select
            If UseAutoTimeSpanForEndTime Then EndTime = Abstracts.MarketMath.TimeEST
            If UseAutoTimeSpanForStartTime Then
                Select Case Time_Span
                    Case EnumBarTimeSpan.Year01 : StartTime = EndTime.Date.AddYears(-1)
                    Case EnumBarTimeSpan.Previous_Day_25000 : StartTime = Abstracts.MarketMath.IntraDayStartTime(EndTime.AddDays(-1))
                    Case Else : StartTime = Abstracts.MarketMath.IntraDayStartTime(EndTime)
                End Select
            End If
        End Sub

        ''' <summary>Requests (and bars) of the same chart are the same: the chart's key (ID) decides, so the request pool keeps one request per chart.</summary>
        Public Overrides Function IsTheSame(e As Abstracts.BaseAbstract) As Boolean
            Dim r = TryCast(e, HistQuoteDataBaseRequest)
            Return r IsNot Nothing AndAlso Abstracts.CommonShared.StringEquals(r.ID, ID)
        End Function

        ''' <summary>Copies the request's own settings from another request.</summary>
        Public Sub CopyRequestFrom(e As HistQuoteDataBaseRequest)
            If e Is Nothing Then Exit Sub
            _ID = e._ID
            Quote = e.Quote
            Interval = e.Interval
            Time_Span = e.Time_Span
            StartTime = e.StartTime
            EndTime = e.EndTime
            UseAutoTimeSpanForStartTime = e.UseAutoTimeSpanForStartTime
            UseAutoTimeSpanForEndTime = e.UseAutoTimeSpanForEndTime
            AppendsQuoteData = e.AppendsQuoteData
            SaveChartToDisk = e.SaveChartToDisk
            BarHistoryType = e.BarHistoryType
            IsTempData = e.IsTempData
            DataOwnerKey = e.DataOwnerKey
            PriceBasis = e.PriceBasis
            If e.DataSourceContext IsNot Nothing Then DataSourceContext.CopyFrom(e.DataSourceContext)
        End Sub

    End Class

End Namespace
