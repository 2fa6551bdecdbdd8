' Holds the settings and live state of one backtest and drives its simulated clock. A caller runs
' Initialize to snap StartPoint and EndPoint to trading-day bounds and put CurrentTime inside
' them. It then runs InitializeTest to zero the counters and the per-strategy P/L table, then
' IncrementTime within a day and IncrementDay between days until TestIsComplete, and finally
' FinalizeTest. IncrementDay stays on the same date while the optimization manager still has
' combinations left, so each date is replayed once per combination. Every CurrentTime change
' notifies the percentage and color properties, and reading PercentageComplete also refreshes the
' estimate that TimeLeft formats.
Imports garleDor.Rules
Imports garleDor.Interfaces
Imports garleDor.Attributes
Imports garleDor.Core
Imports garleDor.Data
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Windows.Media

Namespace Abstracts
''' <summary>
''' Auxiliary class(Developers notes): contains all parameters needed to run strategies
''' </summary>
<Serializable(), Bindable(True)> Public NotInheritable Class BackTest
    Inherits BaseAbstract
    Implements IGenerateDataFormDisplayRules
#Region "Friends"
    ''' <summary>
    ''' GetTotalFees multiplies these two fields, not Entry_Fee or Exit_Fee, so they must be filled
    ''' before fees are computed.
    ''' </summary>
    Friend ActualEntryFee As Double
    Friend ActualExitFee As Double
#End Region
#Region "Enumerators"
    ''' <summary>
    ''' Each value is a number of seconds that IncrementTime adds to CurrentTime per step;
    ''' Interval__10_Min works out to 600.
    ''' </summary>
    Enum EnumSimulated_Quote_Interval
        Interval__1_Sec = 1
        Interval__2_Sec = 2
        Interval__5_Sec = 5
        Interval_10_Sec = 10
        Interval_15_Sec = 15
        Interval_30_Sec = 30
        Interval_60_Sec = 60
        Interval__2_Min = 120
        Interval__3_Min = 180
        Interval__5_Min = 300
        Interval__10_Min = 60 * 10
        Interval__30_Min = 900
    End Enum
    ''' <summary>
    ''' CloseAllTradesAtEndoDay tests only for End_Of_Day, so any other value makes it return False.
    ''' </summary>
    Enum EnumSellMethods
        End_Of_Day
        Leave_Open_Until_Sold '//this is for setting exit methods
    End Enum
    ''' <summary>
    ''' Only Custom_Fees makes GetDataFormDisplayRules show the four fee fields; the other two
    ''' values hide them.
    ''' </summary>
    Enum EnumBrokerFeesApplied
        Do_Not_Apply
        Apply_Broker_Fees
        Custom_Fees
    End Enum
    ''' <summary>
    ''' Chooses the branch GetTotalFees takes: a flat amount per lot, or separate entry and exit
    ''' amounts per trade.
    ''' </summary>
    Enum EnumFeeApplicationType
        Per_Trade
        Per_Contract_or_Lot
    End Enum
    ''' <summary>
    ''' Each Top value's number equals the count in its name; the two keep-all options are 150 and
    ''' 160, above every Top value.
    ''' </summary>
    Enum EnumRunMinimalCriteria
        Top__5 = 5
        Top_10 = 10
        Top_20 = 20
        Top_30 = 30
        Top_60 = 60
        Keep_All_With_Positive_Profit = 150
        Keep_All = 160
    End Enum
    ''' <summary>
    ''' IncrementDaysSkipped takes one of these, and IncrementDay passes only WeekEnd.
    ''' </summary>
    Enum EnumDaySkippedReason
        WeekEnd
        Data_Priming_Request_TimedOut
        Data_Request_TimedOut
    End Enum
#End Region
#Region "Events"
    ''' <summary>
    ''' Raised in turn by IncrementDay, IncrementTime, InitializeTest (before its UpdateStatus
    ''' call), Reset, Initialize, FinalizeTest and UpdateStatus.
    ''' </summary>
    Public Event OnIncrementDay()
    Public Event OnIncrementTime()
    Public Event AfterInitializeTest()
    Public Event OnReset() '//needed this to implement call on observed properties
    Public Event AfterInitialize()
    Public Event AfterFinalizeTest()
    Public Event OnUpdateStatus()
#End Region
#Region "Constructors"
    Public Sub New()
    End Sub
    Public Sub New(ByVal r As DataRow)
        ' Field initializers run before ReadFrom, so the default dates, fees and intervals are
        ' already set when the row is applied.
        MyBase.ReadFrom(r)
    End Sub
#End Region
#Region "Strings"
    Private _Title As String = "My New Backtest"
    <Display(Order:=-99)> Public Property Title As String
        Set(ByVal value As String)
            _Title = value
            Me.NotifyChange("Title")
        End Set
        Get
            Return _Title
        End Get
    End Property
#End Region
#Region "Backtest Time Definitions"

    ''' <summary>
    ''' Set directly, so this default skips the setter's intraday conversion until Initialize
    ''' assigns it again; _EndPoint is computed from it and must stay declared after it.
    ''' </summary>
    Private _StartPoint As Date = Now.AddMonths(-1)
    ''' <summary>Start Date</summary>
    <Bindable(True), Display(Name:="Starting Point", Description:="Specifies the day the backtest will start from. It is valid to start and end backtest on the same day.", Order:=-98), FormSeparator("Dates")>
    Public Property StartPoint() As Date
        Set(ByVal value As Date)
            ' Any assigned time is replaced by the trading-day start that MarketMath gives for
            ' that date, so a mid-day start cannot be stored.
            _StartPoint = Me.GetConvertedToIntraDayStartTime(value)
            Me.NotifyChange("StartPoint")
        End Set
        Get
            Return _StartPoint
        End Get
    End Property
    ''' <summary>
    ''' Default: a month back, plus a month, minus a day, which is about yesterday at the current
    ''' clock time, so a fresh backtest passes IsValid's date check.
    ''' </summary>
    Private _EndPoint As Date = StartPoint.AddMonths(1).AddDays(-1)
    ''' <summary>End Date</summary>
    <Bindable(True), Display(Name:="Ending Point", Description:="Specifies the day the backtest will end on. It is valid to start and end backtest on the same day.", Order:=-97)>
    Public Property EndPoint() As Date
        Set(ByVal value As Date)
            ' Any assigned time is replaced by that date's trading-day end from MarketMath, so the
            ' last day is always run to its close.
            _EndPoint = Me.GetConvertedToIntraDayEndTime(value)
            Me.NotifyChange("EndPoint")
        End Set
        Get
            Return _EndPoint
        End Get
    End Property

#End Region
#Region "Backtest Behavior Parameters"
    <Display(Name:="Optimizations Enabled", Description:="Enables / disables optimization features.", Order:=-96), Bindable(True), FormSeparator("Behavior")> Public Property OptimizationsEnabled() As Boolean = True
    <Display(Description:="Retains / discards days that close down.", Order:=-95), Bindable(True)> Public Property Keep_Down_Days() As Boolean = True
    <Display(Description:="Retains / discards days that close up.", Order:=-94), Bindable(True)> Public Property Keep_Up_Days() As Boolean = True
    <Display(Description:="Retains / discards days with no change.", Order:=-94), Bindable(True)> Public Property Keep_Flat_Days() As Boolean = True
    <Display(Description:="Specifies the daily backtest runs to keep.", Order:=-93)> Public Property Minimal_Reqirement() As EnumRunMinimalCriteria = EnumRunMinimalCriteria.Keep_All
    <Display(Description:="Specifies the accuracy / interval of the automated simulated quote system. The lower the interval the slower the backtest time, but yields more realistic results.", Order:=-93)> Public Property Simulated_Quote_Interval() As EnumSimulated_Quote_Interval = EnumSimulated_Quote_Interval.Interval_10_Sec
    <Display(Description:="Specifies how an open order should be handled.", Order:=-93)> Public Property Sell_Method() As EnumSellMethods = EnumSellMethods.End_Of_Day
    <Display(Description:="Specifies if order form is reloaded each day.", Order:=-93)> Public Property Reset_Order_Daily() As Boolean = True
    ''' <summary>
    ''' Defaults to False, the Boolean default, unlike the Keep_*_Days flags above, which default to
    ''' True.
    ''' </summary>
    <Display(Name:="Keep Daily Data without orders", Description:="Specifies that days without order activity will be retained or discarded.", Order:=-92)> Public Property KeepDailyDataWithNoOrders() As Boolean
#End Region
#Region "Backtest Risk Control Parameters"
    <Display(Description:="Specifies the nearest time, in minutes, the next will be placed after the previous. Zero denotes no pause between trades.", Order:=-90), FormSeparator("Risk Control")> Public Property Pause_Time_Between_Trades() As Double = 0
    ''' <summary>
    ''' IsOverDailyLimit reads this value, and zero makes it return False at once.
    ''' </summary>
    <Display(Description:="Maximum number of transactions that can be placed in one day. A transaction equals 1 entering and 1 exiting trade. Zero denotes no limit.", Order:=-90)> Public Property Max_Trading_Transactions() As Integer = 0 '//needed to TRY Level 2 daytrading rules
    Private __Max_Gain_Per_Day As Decimal '//If 30, Then No Transaction Will Be Taken Above 30 Per Day
    <Display(Description:="Limits the daily gain to a specified amount. Zero denotes no limit.", Order:=-90)>
    Public Property Max_Gain_Per_Day As Decimal
        Set(ByVal value As Decimal)
            ' Negative input is stored as its magnitude, so -30 and 30 both set a cap of 30;
            ' IsOverDailyGainLoss relies on the cap being zero or positive.
            If value < 0 Then value = System.Math.Abs(value)
            __Max_Gain_Per_Day = value
        End Set
        Get
            Return __Max_Gain_Per_Day
        End Get
    End Property
    Dim _Min_Loss_Per_Day As Decimal '//If -30, then No Transaction Will Be Taken Below -30 Per Day
    <Display(Description:="Limits the daily loss to a specified amount. Zero denotes no limit.", Order:=-90)> Public Property Min_Loss_Per_Day() As Decimal
        Set(ByVal value As Decimal)
            ' Positive input is flipped negative, so 30 and -30 both store -30; zero stays zero
            ' and turns the loss check off in IsOverDailyGainLoss.
            If value > 0 Then value = System.Math.Abs(value) * -1
            _Min_Loss_Per_Day = value
        End Set
        Get
            Return _Min_Loss_Per_Day
        End Get
    End Property
#End Region
#Region "Backtest Fee Parameters"
    <Bindable(True), Display(Description:="Applies fees per trade.", Order:=-80), FormSeparator("Fees"), FormDisplayTrigger()> Public Property Broker_Fees() As EnumBrokerFeesApplied = EnumBrokerFeesApplied.Apply_Broker_Fees
    <Bindable(True)> Public Property Fee_Structure() As EnumFeeApplicationType
    <Bindable(True), Display(Description:="Custom entry broker fee.", Order:=-79), DisplayFormat(DataFormatString:="{0:0.00###}")> Public Property Entry_Fee() As Single = 7.99
    <Bindable(True), Display(Description:="Custom exit broker fee.", Order:=-79), DisplayFormat(DataFormatString:="{0:0.00###}")> Public Property Exit_Fee() As Single = 7.99
    <Bindable(True), Display(Description:="Custom exit broker fee per share or lot.", Order:=-78), DisplayFormat(DataFormatString:="{0:0.00###}"), HideFormMember()> Public Property Entry_Fee_Per_Share_Lots() As Single
    <Bindable(True), Display(Description:="Custom exit broker fee per share or lot.", Order:=-78), HideFormMember()> Public Property Exit_Fee_Per_Share_Lots() As Single
    ''' <summary>
    ''' Builds show/hide lists for the form when one of the FormDisplayTrigger properties changes,
    ''' reading that property's current value.
    ''' </summary>
    Public Function GetDataFormDisplayRules(ByVal PropertyName As String) As DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim Rule As New DataFormDisplayRule
        Dim HideProperties As New List(Of String)
        Dim ShowProperties As New List(Of String)
        ' Only Broker_Fees and Bid_Ask_Spread_Style are handled; any other name returns an empty
        ' rule that shows and hides nothing.
        Select Case PropertyName
            Case "Broker_Fees"
                ShowProperties.AddRange({"Entry_Fee", "Exit_Fee", "Entry_Fee_Per_Share_Lots", "Exit_Fee_Per_Share_Lots"})
                Select Case Broker_Fees
                    Case EnumBrokerFeesApplied.Custom_Fees
                        Rule.ShowProperties.AddRange(ShowProperties)
                    Case Else
                        ' Any fee choice other than Custom_Fees hides all four fields, including
                        ' the per-share-or-lot ones that also carry HideFormMember.
                        Rule.HideProperties.AddRange(ShowProperties)
                End Select
            Case "Bid_Ask_Spread_Style"
                ShowProperties.AddRange({"Custom_Bid_Ask_Spread"})
                Select Case Bid_Ask_Spread_Style
                    Case DataApplication.EnumBidAskStyle.Use_Custom_Spread
                        Rule.ShowProperties.AddRange(ShowProperties)
                    Case Else
                        Rule.HideProperties.AddRange(ShowProperties)
                End Select
        End Select
        Return Rule
    End Function
#End Region
#Region "Backtest Database Fields"
    <Bindable(False), HideFormMember(), SQLDataTypeDescription(DataType:=SqlDbType.NText)> _
    Public Property OrderLayout As String
    <Bindable(False), SQLDataTypeDescription(DataType:=SqlDbType.NText), HideFormMember()> _
    Public Property OrderLastRan As String
    ''' <summary>Order form for a Backtest Run</summary>
    <HideFormMember(), HideDatabaseField()> Public Property Order As Order = New Order
    ''' <summary>Determines which range is sent to the Backtest runner</summary>
    Friend Property Prefered_Trading_Interval As HistQuoteDataBaseRequest.EnumBarInterval = HistQuoteDataBaseRequest.EnumBarInterval.Daily
    ''' <summary>Order form guid for a backtest run</summary>
    <SQLDataTypeDescription(DataType:=SqlDbType.NVarChar, Size:="36", IsNullAble:=False), HideFormMember()> Public Property OrderGroupGUID As String
    <SQLDataTypeDescription(DataType:=SqlDbType.NText, IsNullAble:=True), HideFormMember()> Public Property ChartSettings As String
#End Region
#Region "Validation"

    Public Overrides Function IsValid() As Boolean
        ' Errors is cleared first, so the result reflects only this call; the order's own errors
        ' are folded in before the backtest's checks.
        Errors.Clear()
        If Not Me.Order.IsValid Then Errors.Add(Me.Order.Errors)
        If Me.Title = Nothing Then Errors.Add("Backtest 'Title' is empty.")
        ' Both dates must fall strictly before today's midnight; an EndPoint anywhere on today
        ' fails, as does a StartPoint of today.
        If Me.StartPoint >= Today OrElse Not Me.EndPoint < Today Then Errors.Add("Start and end date can not be greater or equal to today's date.")
        If Me.StartPoint > Me.EndPoint Then Errors.Add("Start date can not be greater than end date.")
        Return Not Errors.HasErrors
    End Function

#End Region
#Region "Backtest Timing Properties & Parameters"
    ''' <summary>The current trading time of the backtest</summary>
    <HideFormMember()> Public Property StartTimeOfDay As Date = StartPoint
    ''' <summary>
    ''' Starts from EndPoint's default, but Initialize_StartAndEndPoints replaces both bounds with
    ''' the first day's window, so Days and GetPercentageComplete assume Initialize has run.
    ''' </summary>
    <HideFormMember()> Public Property EndTimeOfDay As Date = EndPoint
    <HideFormMember()> Public Property TestStarted As Date = Now
    <HideFormMember()> Public Property TestEnded As Date = Now
#End Region
#Region "Seeding Parameters | These Parameters Are Used To Synthesize Quotes"

    ''' <summary>
    ''' Marked FormDisplayTrigger, so changing it leads to GetDataFormDisplayRules showing
    ''' Custom_Bid_Ask_Spread only for Use_Custom_Spread.
    ''' </summary>
    <Display(Name:="Bid/Ask Spread Style", Order:=5), FormSeparator("Quote Details"), FormDisplayTrigger()> Public Property Bid_Ask_Spread_Style As DataApplication.EnumBidAskStyle = DataApplication.EnumBidAskStyle.Spread_1_Tick
    Dim _Maximum_Custom_Bid_Ask_Spread As Double = 0.06
    <Display(Description:="Specifies the maximum bid/ask spread. Only used when the 'Bid/Ask Spread Style' is set to 'Use_Custom_Spread'. Example a value of .10 specifies minimum bid to equate the ( price - .05 ) and the maximum ask equate ( price + .05 ) respectively. Value must be greater than zero.", Order:=5)>
    Public Property Custom_Bid_Ask_Spread() As Double
        Set(ByVal value As Double)
            ' Zero or negative input becomes 0.02, so the stored spread is always positive.
            If value <= 0 Then value = 0.02
            _Maximum_Custom_Bid_Ask_Spread = value
        End Set
        Get
            Return _Maximum_Custom_Bid_Ask_Spread
        End Get
    End Property
    Dim _Maximum_Custom_Bid_Ask_Size As Double = 3000
    <Display(Description:="Specifies the maximum bid/ask size. A value of zero will auto generate the max size based on the formula (volume per interval / 10).", Order:=5)>
    Public Property Custom_Bid_Ask_Size() As Double
        Set(ByVal value As Double)
            If value < 0 Then value = 0.02
            _Maximum_Custom_Bid_Ask_Size = value
        End Set
        Get
            Return _Maximum_Custom_Bid_Ask_Size
        End Get
    End Property
    <Bindable(True), Display(Description:="Amount of volatility to apply when synthesizing quotes. Low - 25% , Medium - 50%, High - 75%, Erratic - 100%. These values determine the randomness of price creation per candle interval.", Order:=5)> Public Property Quote_Volatility() As DataApplication.EnumQuoteVolatility = DataApplication.EnumQuoteVolatility.Medium
    <Display(Description:="Seed for random number generation.", Order:=6), Bindable(True)> Public Property Seed() As Double = 10369

#End Region
#Region "Timeout(Orders/Intraday Trade)"
    ''' <summary>
    ''' Seconds allowed between InitializeTimeOut and IntradayTestTimedOut turning True; it is not a
    ''' property, so it never reaches the form.
    ''' </summary>
    Dim IntradayTestTimeOutInSeconds As Integer = 10
    <HideFormMember()> Public Property DaysSkipped As Integer = 0
    ''' <summary>Time allowed for the Ionquote to return data(default=20sec)</summary>
    <Display(Order:=10), FormSeparator("Timeout")> Public Property Data_Request_Timeout_In_Seconds() As Integer = 20
#End Region
#Region "Testing"
    ''' <summary>Current Time Used</summary>
    Dim _CurrentTime As Date = Now
    ''' <summary>Specifies current testing time for simulated quotes</summary>
    <Bindable(True), HideFormMember()> Public Property CurrentTime() As Date
        Set(ByVal value As Date)
            _CurrentTime = value
            ' PercentageComplete and PercentageCompleteColor have no setters and are computed from
            ' CurrentTime, so they are notified here.
            NotifyChange("CurrentTime")
            NotifyChange("PercentageComplete")
            NotifyChange("PercentageCompleteColor")
        End Set
        Get
            Return _CurrentTime
        End Get
    End Property
#End Region
#Region "Status"

    ''' <summary>Specifies current back-test status</summary>
    <Bindable(True), HideAllDatabaseFields(), HideFormMember()> Public ReadOnly Property BackTestStatus As String
        Get
            '//28.04%
            Dim PercentageBased As String = ""
            ' Win share of counted trades: 3 gains and 1 loss give " - 75.0%"; with no trades
            ' counted the suffix stays empty.
            If TotalProfitTable + TotalNonProfitTable <> 0 Then
                PercentageBased = " - " & FormatNumber(((TotalProfitTable / (TotalProfitTable + TotalNonProfitTable)) * 100), 1).ToString & "%"
            End If
            ' Placeholder numbers are out of order: {5} is TimeLeft beside the date, and {9}
            ' appends the win percentage to the wins/losses line.
            Return String.Format("{0} - {5}" & vbCrLf & vbCrLf & "Total Trades {1}" & vbCrLf &
                    "Wins / Losses : {6} / {7}{9}" & vbCrLf &
                    "Entering Trades : {2}" & vbCrLf &
                    "Targets / Stopped : {3} / {4}" & vbCrLf &
                    "Fees : {8}", CurrentTime.ToShortDateString, TotalTrades_PerRun, TotalEntrys_PerRun, TotalTargetsHit_PerRun, TotalStopped_PerRun, TimeLeft, TotalProfitTable, TotalNonProfitTable, FormatCurrency(TotalFees, 2), PercentageBased)
        End Get
    End Property

    ''' <summary>Specifies current back-test status</summary>
    <HideAllDatabaseFields(), Bindable(True), HideFormMember()> Public ReadOnly Property BackTestProfit As String
        Get
            Dim str As String = Nothing
            '//display profit by strategy
            For Each keypair As KeyValuePair(Of Integer, Dictionary(Of Date, Decimal)) In BackTestRunPL
                ' Adds every recorded run's profit for one strategy: runs of 50, -20 and 5 give
                ' 35.
                Dim Total = 0@
                For Each v In keypair.Value
                    Total += v.Value
                Next
                ' Displays the key plus one, so strategy 0 shows as "Strategy (1)"; with no
                ' strategies the result stays Nothing.
                str &= String.Format("Strategy ({0}) : {1}", keypair.Key + 1, FormatCurrency(Total, 2)) & vbCrLf
            Next
            Return str
        End Get
    End Property

    ''' <summary>
    ''' Both status strings are computed on read, so bound views refresh only when this raises their
    ''' change notices.
    ''' </summary>
    Sub UpdateStatus()
        NotifyChange("BackTestStatus")
        NotifyChange("BackTestProfit")
        RaiseEvent OnUpdateStatus()
    End Sub

    <HideFormMember()> Public Property CurrentLoopState() As String '//Used For Displaying Status Of Current UP Or DOWN loop being recorded
#End Region
#Region "Counters"
    Friend TotalTrades_PerRun As Integer
    Friend TotalStopped_PerRun As Integer
    Friend TotalEntrys_PerRun As Integer
    Friend TotalTargetsHit_PerRun As Integer
    Friend IntradyValue As Decimal
    Friend TotalProfitTable As Decimal
    Friend TotalNonProfitTable As Decimal
    Friend TotalFees As Decimal

#End Region
#Region "Calculations"
    ''' <summary>
    ''' Counts one outcome per call against IntradyValue: with IntradyValue 0, a value of 12 adds a
    ''' gain, -4 adds a loss, and 0 adds nothing.
    ''' </summary>
    Friend Sub CalcProfitLoss(ByVal o As IntradayDetails)
        If IntradyValue = o.IntradayMarketValue Then Exit Sub
        If o.IntradayMarketValue > IntradyValue Then '//converted value > initial value = gain
            TotalProfitTable += 1
        Else
            TotalNonProfitTable += 1
        End If
    End Sub
#End Region
#Region "Time Manipulation"

    ''' <summary>Calculates no of days between start and end day</summary>
    Public ReadOnly Property Days As Integer
        Get
            ' Whole days between the current day window's bounds, never below 1; after Initialize
            ' both lie on the same date, so the result is 1.
            Return System.Math.Max(System.Math.Abs(Me.StartTimeOfDay.Subtract(Me.EndTimeOfDay).Days), 1)
        End Get
    End Property

    ''' <summary>Trading End Time</summary>
    Public ReadOnly Property CurrentDayEndTime As Date
        Get
            Return GetConvertedToIntraDayEndTime(Me.CurrentTime)
        End Get
    End Property
    ''' <summary>Trading Start Time</summary>
    Public ReadOnly Property CurrentDayStartTime As Date
        Get
            Return GetConvertedToIntraDayStartTime(Me.CurrentTime)
        End Get
    End Property
    Private Function GetConvertedToIntraDayStartTime(ByVal A As Date)
        Return MarketMath.GetConvertedToIntraDayStartTime(A)
    End Function
    Private Function GetConvertedToIntraDayEndTime(ByVal A As Date)
        Return MarketMath.GetConvertedToIntraDayEndTime(A)
    End Function
    Public Function TestIsComplete() As Boolean
        ' Also counts as complete when CurrentTime is before StartPoint, which IsANewRun uses to
        ' start over.
        Return CurrentTime >= EndPoint OrElse CurrentTime < StartPoint
    End Function

    Function IntradayTestIsComplete() As Boolean '//looks to see if intraday strategy testing  beyond start and end time of day
        ' True once CurrentTime reaches the trading-day end for its own date.
        Return CurrentTime >= GetConvertedToIntraDayEndTime(CurrentTime)
    End Function
    Sub IncrementDay()
        ' Snaps back to the day's start first, so the next intraday pass opens at the start
        ' whether or not the date moves.
        Me.CurrentTime = Me.GetConvertedToIntraDayStartTime(Me.CurrentTime)
        Dim NextDay As Boolean = False
        '//check if there are unrun optimizations in this strategy, else go to next day
        If Optimizations.IsComplete() Then NextDay = True Else Optimizations.IncrementFactorials() : NextDay = Optimizations.IsComplete() 'Increment Strategy Levels And Set Bool Var To True If IsComplete
        If NextDay Then
            Me.CurrentTime = Me.CurrentTime.AddDays(1)
            ' Indexes are reset only when the date moves, so the next date starts again from the
            ' first combination.
            Optimizations.ResetIndexes() '//Sets all indexes to one for the next day incrementing
        End If
        If MarketMath.IsWeekend(Me.CurrentTime) Then
            ' Steps one day at a time past weekend days, counting each: from Friday, one step
            ' reaches Saturday, the loop moves on to Monday, and DaysSkipped rises by 2.
            Do Until MarketMath.IsWeekday(Me.CurrentTime)
                Me.CurrentTime = Me.CurrentTime.AddDays(1)
                IncrementDaysSkipped(EnumDaySkippedReason.WeekEnd)
            Loop
        End If
        '//raise event
        RaiseEvent OnIncrementDay()
    End Sub
    Sub IncrementTime()
        ' The interval enum holds seconds, so one step of Interval__2_Min moves the clock by 120
        ' seconds. Interval__30_Min keeps its stored value 900 and moves it by 1800 seconds.
        Me.CurrentTime = Me.CurrentTime.AddSeconds(If(Me.Simulated_Quote_Interval = EnumSimulated_Quote_Interval.Interval__30_Min, 1800, Me.Simulated_Quote_Interval))
        '//raise event
        RaiseEvent OnIncrementTime()
    End Sub
    Public Function GetPercentageComplete() As Decimal
        Dim c As Decimal
        Try
            ' Denominator is the whole test span in ticks; a zero span divides by zero and is
            ' caught below.
            Dim Total As Decimal = New Decimal(Me.EndPoint.Subtract(Me.StartPoint).Ticks)
            Dim [Partial] As Decimal
            '//check for optimizations
            If Optimizations.Exist Then
                ' Whole days elapsed, plus the optimization manager's fraction times one day
                ' window; three days in and halfway through the combinations adds half a day to
                ' three days.
                [Partial] = New Decimal(New TimeSpan(Convert.ToInt32(Math.Floor(CDec(CurrentTime.Subtract(StartPoint).Days))), 0, 0, 0).Ticks) + ((Optimizations.GetPercentageComplete * New Decimal(EndTimeOfDay.Subtract(StartTimeOfDay).Ticks)))
            Else
                ' Without optimizations progress is plain elapsed time: 25 hours into a 100-hour
                ' span gives 25.
                [Partial] = New Decimal(CurrentTime.Subtract(StartPoint).Ticks)
            End If
            ' Capped at 100 so a CurrentTime past EndPoint never reports over 100 percent.
            c = Math.Min([Partial] / Total, 1D) * 100D
        Catch : c = Nothing : End Try
        Return c
    End Function
    <Bindable(True), HideFormMember()> Public ReadOnly Property PercentageComplete() As Decimal
        Get
            ' Reading this property also updates _TimeLeft, so TimeLeft is only as current as the
            ' last read of PercentageComplete.
            Dim P = GetPercentageComplete()
            If P > 0 Then
                Dim n As Long = Now.Subtract(TestStarted).Ticks
                ' Projects the total from elapsed wall time: 10 minutes elapsed at 25 percent
                ' means 40 in all, leaving 30 minutes.
                _TimeLeft = New TimeSpan(n * (100 / P) - New Decimal(n))
            End If
            Return P
        End Get
    End Property
    <Bindable(True), HideFormMember()> Public ReadOnly Property PercentageCompleteColor() As Color
        Get
            '//return grey for no datapoints
            If Me.BackTestRunPL.Count = 0 Then Return Colors.DarkGray

            ' Colors by the last entry in the last strategy's table: positive gives green, and
            ' zero or negative gives red.
            Return If(Me.BackTestRunPL.Last.Value.Values.Last > 0, Colors.Green, Colors.Red)

        End Get
    End Property

    <Bindable(True), HideFormMember()> Public ReadOnly Property TimeLeft As String
        Get
            Dim TimeType As String = Nothing
            Dim Left As Decimal
            ' Uses the largest unit that exceeds 1: 90 minutes gives "1.5 Hours Remaining", 45
            ' minutes gives "45 Minutes Remaining".
            If Math.Abs(_TimeLeft.TotalHours) > 1 Then
                Left = FormatNumber(Math.Abs(_TimeLeft.TotalHours), 1)
                TimeType = "Hours"
            ElseIf Math.Abs(_TimeLeft.TotalMinutes) > 1 Then
                Left = FormatNumber(Math.Abs(_TimeLeft.TotalMinutes), 0)
                TimeType = "Minutes"
            Else
                Left = FormatNumber(Math.Abs(_TimeLeft.TotalSeconds), 0)
                TimeType = "Seconds"
            End If
            Return String.Format("{0} {1} Remaining", Left, TimeType)
        End Get
    End Property


    ''' <summary>
    ''' Starts at zero, so TimeLeft reads "0 Seconds Remaining" until PercentageComplete returns a
    ''' positive value.
    ''' </summary>
    Private _TimeLeft As New TimeSpan
#End Region
#Region "Tests"
    Sub Initialize()
        ' The bounds are normalized before AfterInitialize is raised, so handlers see the final
        ' StartPoint, EndPoint and day window.
        Me.Initialize_StartAndEndPoints()
        RaiseEvent AfterInitialize()
    End Sub
    ''' <summary>
    ''' Zeroes the per-run counters and P/L table, stamps the start time used by the time-left
    ''' estimate, then raises events and refreshes status.
    ''' </summary>
    Sub InitializeTest()
        '//reset counters
        TotalTrades_PerRun = 0
        TotalEntrys_PerRun = 0
        TotalStopped_PerRun = 0
        TotalTargetsHit_PerRun = 0
        IntradyValue = Nothing
        TotalProfitTable = Nothing
        TotalNonProfitTable = Nothing
        TotalFees = Nothing
        Me.BackTestRunPL.Clear()
        Me.Order.SyncIDInfo()
        Me.DaysSkipped = 0
        Me.TestStarted = Now
        Me.TestEnded = Now
        '//raise event
        RaiseEvent AfterInitializeTest()
        Me.UpdateStatus()
        ' Optimizations are cleared only when CurrentTime is at StartPoint or outside the range; a
        ' test resumed mid-range keeps its combination progress.
        If IsANewRun() Then ResetOptimizations()
    End Sub

    Private Started As Date
    Friend Optimizations As New Global.A.OptimizationManager
    Sub InitializeTimeOut()
        ' Must run before IntradayTestTimedOut; until then Started is the default Date and the
        ' test counts as timed out immediately.
        Started = Now
    End Sub
    Function IntradayTestTimedOut() As Boolean
        Return (Now.Subtract(Started).TotalSeconds > Me.IntradayTestTimeOutInSeconds)
    End Function
    Sub IncrementDaysSkipped(ByVal r As EnumDaySkippedReason)
        ' Every call adds one, whatever the reason passed.
        Me.DaysSkipped += 1
    End Sub
    Private Sub Initialize_StartAndEndPoints()
        '//convert start and endpoint to marketday start and end times respectively
        Me.StartPoint = Me.GetConvertedToIntraDayStartTime(Me.StartPoint)
        Me.EndPoint = GetConvertedToIntraDayEndTime(Me.EndPoint)
        '//assign start and end time of day to start point for testing
        StartTimeOfDay = StartPoint
        EndTimeOfDay = StartPoint
        StartTimeOfDay = GetConvertedToIntraDayStartTime(StartTimeOfDay)
        EndTimeOfDay = GetConvertedToIntraDayEndTime(EndTimeOfDay)
        ' CurrentTime is kept when it already lies in [StartPoint, EndPoint), so re-initializing
        ' does not lose the test's position.
        If CurrentTime < StartPoint OrElse Not CurrentTime < EndPoint Then SetCurrentTimeToStartPoint()
    End Sub
    Private Sub SetCurrentTimeToStartPoint()
        CurrentTime = StartTimeOfDay
    End Sub
    Sub Reset()
        Initialize_StartAndEndPoints()
        ' Unlike Initialize, always rewinds CurrentTime to the first day's start before raising
        ' OnReset.
        SetCurrentTimeToStartPoint()
        RaiseEvent OnReset()
    End Sub
    Function TestIsAtStartPoint() As Boolean
        Return CurrentTime = StartPoint
    End Function
    Sub FinalizeTest()
        Me.TestEnded = Now
        RaiseEvent AfterFinalizeTest()
    End Sub
    Function CloseAllTradesAtEndoDay() As Boolean
        Return (Me.Sell_Method = EnumSellMethods.End_Of_Day)
    End Function
    Function IsANewRun() As Boolean
        ' At the start or outside the range counts as new; anywhere in between counts as a resumed
        ' test.
        Return Me.TestIsComplete OrElse Me.TestIsAtStartPoint
    End Function
    Private Sub ResetOptimizations()
        Optimizations.Clear()
    End Sub
#End Region
#Region "P/L Dictionary"
    ''' <summary>
    ''' Strategy index, then run start time, then that run's latest profit; BackTestProfit sums it
    ''' and PercentageCompleteColor reads its last entry.
    ''' </summary>
    Dim BackTestRunPL As New Dictionary(Of Integer, Dictionary(Of Date, Decimal))

    Public Sub UpdateRunningPL(ByVal b As BackTestRun)
        Dim Table As New Dictionary(Of Date, Decimal)
        ' An existing table is changed in place; a repeat RunStarted overwrites its profit, so one
        ' run keeps only its latest value.
        If BackTestRunPL.ContainsKey(b.StrategyIndex) Then
            Table = BackTestRunPL(b.StrategyIndex)
            If Table.ContainsKey(b.RunStarted) Then
                Table(b.RunStarted) = b.Profit
            Else
                Table.Add(b.RunStarted, b.Profit)
            End If
        Else
            ' First profit for a strategy creates its table holding this single run.
            Table.Add(b.RunStarted, b.Profit)
            BackTestRunPL.Add(b.StrategyIndex, Table)
        End If
    End Sub
#End Region
#Region "Fees Calculation"
    Friend ExitCostPerShareLot As Decimal
    Friend EntryCostPerShareLot As Decimal
    '//This is called after ContractsLots is calculated (even in cases of custom fee)
    Function GetTotalFees(ByVal TotalEntryAndExitingTrades As Decimal, ByVal ContractsLots As Integer) As Decimal
        ' Neither branch adds Exit_Fee or Entry_Fee directly; only the Actual* fields are used.
        Select Case Fee_Structure
            Case EnumFeeApplicationType.Per_Contract_or_Lot
                ' Entry fee per lot only: 100 lots at 0.01 cost 1.00, and no exit charge is added.
                Return ActualEntryFee * ContractsLots
            Case EnumFeeApplicationType.Per_Trade
                ' Half the count is treated as entries and half as exits: 4 trades at 7.99 each
                ' side give 2 × 7.99 + 2 × 7.99 = 31.96.
                Return (ActualEntryFee * (TotalEntryAndExitingTrades / 2)) + (ActualExitFee * (TotalEntryAndExitingTrades / 2)) '//divide by two to remove exit trades
        End Select
    End Function

#End Region
#Region "Daily Trade And Gain / Loss Controls"
    ''' <summary>
    ''' With a limit of 3, the third transaction of the day already reports over the limit, because
    ''' the comparison includes equality.
    ''' </summary>
    Function IsOverDailyLimit(ByVal DailyTrades As Integer) As Boolean
        '//return false if Feature Disabled
        If Me.Max_Trading_Transactions = 0 Then Return False
        '//return the result
        Return DailyTrades >= Me.Max_Trading_Transactions
    End Function
    Function IsOverDailyGainLoss(ByVal PL As Decimal) As Boolean
        ' With caps 30 and -30, PL 30 or -30 trips the check and PL 10 does not; a zero cap
        ' disables that side alone.
        Return If(PL >= Max_Gain_Per_Day AndAlso Max_Gain_Per_Day <> 0, True, If(PL <= Min_Loss_Per_Day AndAlso Min_Loss_Per_Day <> 0, True, False))
    End Function
#End Region
End Class
End Namespace
