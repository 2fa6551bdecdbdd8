' Runs a trading backtest on a BackgroundWorker. RunTest validates and saves the current BackTest,
' then the worker initializes it and loops day by day and, within each day, step by step: it
' synthesizes quotes from historical chart data, queues the backtest's order and processes
' practice orders through the OrderApplication. Executions come back through the OnOrderExecuted
' handler, which updates counters, profit and fees on both the BackTest and the current
' BackTestRun. Each day becomes a BackTestRun row, its filled orders BackTestOrderList rows and
' its fees a BackTestBrokerCost row in a database that InitializeDatabase creates and migrates by
' version number. Master's pools hold the simulated quotes, charts, orders and positions, while
' RealMaster supplies the real quotes, tick sizes and historical bars. Loading or creating a
' backtest while the worker runs is deferred through AfterStop until RunWorkerCompleted.
#Region " Imports "

Imports garleDor.Data
Imports garleDor.Abstracts

Imports garleDor.Converters
Imports System.ComponentModel
Imports garleDor.Addin
Imports garleDor.Attributes
Imports garleDor.Interfaces
Imports System.IO
Imports System.Collections.ObjectModel

#End Region

Namespace Core


''' <summary>
''' Drives a backtest on a BackgroundWorker, day by day and tick by tick. Runs, trades and costs are
''' stored in the garleDor_BackTest database.
''' </summary>
<Serializable>
Public NotInheritable Class BackTestApplication
    Inherits BaseApplication

#Region " Enumerations "

    ''' <summary>
    ''' Stage value carried by OnReportStatusStage; Data_Priming is its one member.
    ''' </summary>
    Public Enum EnumStatusStage

        Data_Priming

    End Enum

    'Trades Per Run
    Public Enum EnumTradeselections
        ''' <summary>
        ''' Chooses the filter the summary queries add to BackTestOrderList: All adds none,
        ''' EnteringTrade adds EnteringTrade = 1 and ExitingTrade adds EnteringTrade = 0.
        ''' </summary>
        All
        EnteringTrade
        ExitingTrade
    End Enum

#End Region

#Region " Private Members "

    'Interror Classes
    Friend RealMaster As MasterApplication

    ''' <summary>
    ''' Taken from the master's Order application in the constructor; declared WithEvents so the
    ''' OnOrderExecuted and OnRemovePracticeOrderOverLimit handlers below receive its events.
    ''' Dispose disposes it.
    ''' </summary>
    Friend WithEvents _OrderApp As OrderApplication

    ''' <summary>
    ''' WithEvents binds the AfterInitializeTest, OnIncrementDay, OnIncrementTime, OnReset and
    ''' OnUpdateStatus handlers below. Loading and creating backtests change its contents with
    ''' CopyFrom instead of assigning a new object, so those handlers stay attached.
    ''' </summary>
    Private WithEvents _CurrentBackTest As New BackTest
    ''' <summary>
    ''' Replaced by a new instance at the start of each trading day in InitializeDataPools, but only
    ''' when no practice position is open; otherwise the same run carries on into the next day.
    ''' </summary>
    Private WithEvents _CurrentBackTestRun As New BackTestRun

    ''' <summary>
    ''' One worker per application; its IsBusy flag is what IsRunning reports, and DoWork receives
    ''' this instance as its argument.
    ''' </summary>
    Private WithEvents BacktestThread As New BackgroundWorker

    ''' <summary>
    ''' A load or new backtest asked for while the worker runs; RunWorkerCompleted does it once the
    ''' worker has stopped using the current backtest.
    ''' </summary>
    Private AfterStop As Action

#End Region

#Region " Public Events "

    ''' <summary>
    ''' Raised on the thread that started the worker, through the ReportProgress(-1) call at the
    ''' start of DoWork.
    ''' </summary>
    Public Event OnRunTest()
    ''' <summary>
    ''' Raised from RunWorkerCompleted after a run ends, or straight from StopTest when no run is
    ''' active.
    ''' </summary>
    Public Event OnStopTest()
    ''' <summary>
    ''' Raised at the start of RunTest, before the practice account ID is set and before IsValid is
    ''' checked, so its handlers run ahead of validation.
    ''' </summary>
    Public Event OnRequestCurrentBackTestState()
    ''' <summary>
    ''' Raised from ProgressChanged for any percentage other than -1, carrying the BackTest passed
    ''' as the progress UserState.
    ''' </summary>
    Public Event OnReportStatus(ByVal b As BackTest)
    Public Event OnReportStatusStage(ByVal b As EnumStatusStage)
    Public Event OnReset()
    Public Event OnInitializeCurrentBackTest()

    Public Event AfterSaveBackTest()
    Public Event OnDeleteBackTest()
    Public Event OnCreateNewBackTest()
    Public Event OnLoadNewBackTest()
    Public Event OnInitializeDatabase()
    Public Event BeforeSaveBackTest()
    Public Event OnCleanBackTest()

    ''' <summary>
    ''' Used for the backtest to increment time
    ''' </summary>
    ''' <remarks></remarks>
    Public Event OnIncrementTime()

    ''' <summary>
    ''' Carries the backtest's OrderLastRan text together with the strategy index and loop state
    ''' passed to LoadLastRanOrder.
    ''' </summary>
    Public Event OnLoadLastRanOrder(e As String, StrategyIndex As Integer, LoopState As String) 'OrderId, StrategyIndex

    ''' <summary>
    ''' Raised at the end of InitializeCurrentBackTest, which runs inside DoWork, so its handlers
    ''' run on the worker thread.
    ''' </summary>
    Public Event OnInitializeCurrentBackTestComplete()

    ''' <summary>
    ''' Relays the current backtest's OnUpdateStatus event on whichever thread raised it; during a
    ''' run UpdateStatus is called from the worker thread.
    ''' </summary>
    Public Event OnUpdateStatus()

#End Region

#Region " Private Members "

    '/////Current day High, Low & Last/////
    Private HighLowPrices As New Dictionary(Of DateTime, IEnumerable(Of Single))
    Private _ListOofHistorical As New Generic.List(Of HistoricalDataPoint)


    '\\DO NOT CHANGE ANYTHING IN THIS BLOCK\\

    Private DataOwnerKey As String = [Enum].GetName(GetType(AddInDataApplication.EnumDataSourceRoute), AddInDataApplication.EnumDataSourceRoute.HistoricalBackTest)


    '//////////////////////////////////////////

    'Database//////////////////////////////////////////////////////////////////////////////
    Dim DBName As String = "garleDor_BackTest"
    ''' <summary>
    ''' Passed together with DBName to every database call in this class.
    ''' </summary>
    Dim DBPassword As String

#End Region

#Region " Constructor "

    ''' <summary>
    ''' RealMaster is not assigned here; it has to be set before RunTest, because
    ''' CheckHistoricalQuoteSyntheses, OkayToProceedWithTradingDay, CleanDataRequest and
    ''' ClearHistoricals all dereference it.
    ''' </summary>
    Public Sub New(m As MasterApplication)
        MyBase.New(m)
        _OrderApp = m.Applications.Order
    End Sub

#End Region

#Region " Properties "

    Friend ReadOnly Property CurrentBackTest As BackTest
        Get
            Return _CurrentBackTest
        End Get
    End Property

    Friend ReadOnly Property CurrentBackTestRun As BackTestRun
        Get
            Return _CurrentBackTestRun
        End Get
    End Property

#End Region

#Region " Public Methods "

#Region " Run Test "

    Public Function IsReadyToRun() As Boolean
        Return Not IsRunning()
    End Function

    Public Function IsRunning() As Boolean
        Return BacktestThread.IsBusy
    End Function

    ''' <summary>
    ''' Does nothing while the worker is busy. The backtest row is saved before the worker starts,
    ''' and an invalid backtest shows the first entry of Errors in a message box, so IsValid being
    ''' False requires at least one error in that list.
    ''' </summary>
    Public Sub RunTest()

        If BacktestThread.IsBusy = False Then

            OnRequestCurrentBackTestStateProceed()
            CurrentBackTest.Order.accountID = CurrentBackTest.Order.GetPracticeAccountID()

            If CurrentBackTest.IsValid = True Then

                SaveCurrentBackTest()

                BacktestThread.WorkerSupportsCancellation = True
                BacktestThread.WorkerReportsProgress = True
                ' The argument is a one-element array; DoWork reads element 0 and casts it back to
                ' BackTestApplication.
                BacktestThread.RunWorkerAsync(New BackTestApplication() {Me})

            Else
                'backtest is no good. Reasons are stored in .Errors. clients can view the problems by checking this list
                System.Windows.MessageBox.Show(CurrentBackTest.Errors(0).Problem)

            End If

        End If

    End Sub

    Private Sub OnRunTestProceed()
        RaiseEvent OnRunTest()
    End Sub

    Private Sub OnStopTestProceed()
        RaiseEvent OnStopTest()
    End Sub

    ''' <summary>
    ''' Only requests cancellation: the worker checks CancellationPending between steps, so the run
    ''' stops after its current step, and OnStopTest is raised later from RunWorkerCompleted. With
    ''' no run active the event is raised at once.
    ''' </summary>
    Public Sub StopTest()
        If IsRunning() = True Then
            BacktestThread.CancelAsync()
        Else
            OnStopTestProceed()
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. The sequence is: report -1 so OnRunTest fires, initialize the
    ''' backtest, advance days until the test completes or is cancelled, then run end-of-test
    ''' processing and shrink the database.
    ''' </summary>
    Private Sub BacktestThread_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BacktestThread.DoWork

        Dim Backtest_Application = CType(e.Argument(0), BackTestApplication)
        Dim b = Backtest_Application.CurrentBackTest
        Dim bgw As BackgroundWorker = CType(sender, BackgroundWorker)


        ' -1 is a marker that ProgressChanged turns into OnRunTest instead of a status report.
        bgw.ReportProgress(-1)

        Backtest_Application.InitializeCurrentBackTest()

        ' IncrementDay already loops until completion or cancellation, so this outer loop normally
        ' runs once; its own checks end the run when IncrementDay returns on a cancel request.
        Do

            If Backtest_Application.TestIsComplete = True Then Exit Do
            If bgw.CancellationPending Then Exit Do

            Backtest_Application.IncrementDay(bgw)

        Loop


        ' Reached after a cancel as well, so a stopped test still closes open positions, writes
        ' its last day's orders, applies the keep filters and finalizes.
        Backtest_Application.CloseAllPositions()

        ' Me is the same object as Backtest_Application, since RunTest passes Me as the worker
        ' argument.
        Master.Applications.Database.Shrink(Me.DBName, Me.DBPassword)
    End Sub

    ''' <summary>
    ''' BackgroundWorker raises this on the synchronization context that called RunWorkerAsync,
    ''' which lets the two events below reach UI handlers.
    ''' </summary>
    Private Sub BacktestThread_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BacktestThread.ProgressChanged


        If e.ProgressPercentage = -1 Then
            OnRunTestProceed()
        Else
            ' A report whose UserState is not a BackTest makes this cast fail; a UserState of
            ' Nothing passes Nothing to the handlers.
            OnReportStatusProceed(CType(e.UserState, BackTest))
        End If

    End Sub

    Public Event OnExportOrderRequest(e As BackTestExportConfiguration)
    Public Event OnExportBackTestSettings(e As BackTestExportConfiguration)
    Public Event OnExportImageSnapShot(e As BackTestExportConfiguration)

    ''' <summary>
    ''' Unlike the two export methods below, exceptions thrown by handlers are caught and dropped
    ''' here.
    ''' </summary>
    Friend Sub ExportImageSnapShot(e As BackTestExportConfiguration)
        Try
            RaiseEvent OnExportImageSnapShot(e)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The bare Throw rethrows the handler's exception unchanged, so callers see failures from the
    ''' export handlers.
    ''' </summary>
    Friend Sub ExportBackTestSettings(e As BackTestExportConfiguration)
        Try
            RaiseEvent OnExportBackTestSettings(e)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Friend Sub ExportOrder(e As BackTestExportConfiguration)
        Try
            RaiseEvent OnExportOrderRequest(e)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' By the time this handler runs the worker no longer reports IsBusy, so a deferred
    ''' LoadBackTest or CreateNewBackTest passes its IsRunning check and proceeds.
    ''' </summary>
    Private Sub BacktestThread_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BacktestThread.RunWorkerCompleted

        Me.OnStopTestProceed()

        ' The field is cleared before the action runs, so only the last request made during the
        ' run is performed, and an action that sets AfterStop again is not wiped out afterwards.
        ' Two LoadBackTest calls during one run load only the second backtest.
        Dim pending = AfterStop
        AfterStop = Nothing
        If pending IsNot Nothing Then pending()

    End Sub

    Private Sub OnReportStatusProceed(ByVal b As BackTest)

        RaiseEvent OnReportStatus(b)

    End Sub

    Private Sub OnReportStatusStageProceed(ByVal b As EnumStatusStage)

        RaiseEvent OnReportStatusStage(b)

    End Sub

    Private Sub OnRequestCurrentBackTestStateProceed()
        RaiseEvent OnRequestCurrentBackTestState()
    End Sub

    ''' <summary>
    ''' Runs on the worker thread at the start of each RunTest. A completed test is reset first so
    ''' it can run again. For a new run it clears practice orders, simulated charts and quotes,
    ''' removes data items owned by the route, deletes earlier results for this backtest, fixes the
    ''' fees and loads optimizations; otherwise it only calls InitializeTest.
    ''' </summary>
    Private Sub InitializeCurrentBackTest()

        'Reset internal time frames
        If Me.TestIsComplete = True Then
            ' Reset also empties the order queue, order list and account position pools, so
            ' nothing from the finished run is carried into the next one.
            Reset()
        End If

        'If we are just starting this test run, call to reset applications state
        If CurrentBackTest.IsANewRun = True Then

            'Clear all Orders beyond initial OrderState passed to backtest
            With Master.Applications
                .Order.ClearPracticeOrders()

                .Data.RemoveAllCharts()

                .Master.DataManager.PoolOfQuotes.Items.Clear()
            End With

            ' Removes from RealMaster's data the items keyed by the simulated master's route name.
            Me.RealMaster.Applications.Data.RemoveItemsByDataOwnerKey(Master.DataSourceContext.Route.ToString())
            Me._ListOofHistorical.Clear()

            ' Deletes this backtest's BackTestOrderList and BackTestRun rows, so a new run's
            ' results are not mixed with those of an earlier run.
            DeleteRunData(CurrentBackTest)

            ' Fixes the entry and exit fees for the whole run from one of three sources: the
            ' primary provider's equity fee schedule, the backtest's own custom fee fields, or
            ' zero.
            Select Case CurrentBackTest.Broker_Fees
                Case BackTest.EnumBrokerFeesApplied.Apply_Broker_Fees
                    With Master.GetRealMaster(Master.DataSourceContext.Route).PrimaryProvider.FeesForEquites
                        ' GetCommissionFee(True) supplies the entry fee and
                        ' GetCommissionFee(False) the exit fee.
                        CurrentBackTest.ActualEntryFee = Convert.ToDouble(.GetCommissionFee(True))
                        CurrentBackTest.ActualExitFee = Convert.ToDouble(.GetCommissionFee(False))

                        CurrentBackTest.EntryCostPerShareLot = .EntryFeePerShareOrContract
                        CurrentBackTest.ExitCostPerShareLot = .ExitFeePerShareOrContract
                    End With

                Case BackTest.EnumBrokerFeesApplied.Custom_Fees
                    CurrentBackTest.ActualEntryFee = CurrentBackTest.Entry_Fee
                    CurrentBackTest.ActualExitFee = CurrentBackTest.Exit_Fee

                    CurrentBackTest.EntryCostPerShareLot = CDec(CurrentBackTest.Entry_Fee_Per_Share_Lots)
                    CurrentBackTest.ExitCostPerShareLot = CDec(CurrentBackTest.Exit_Fee_Per_Share_Lots)
                ' Here the per-lot costs are Nothing, which is 0 for Decimal.
                Case BackTest.EnumBrokerFeesApplied.Do_Not_Apply
                    CurrentBackTest.ActualEntryFee = 0
                    CurrentBackTest.ActualExitFee = 0

                    CurrentBackTest.EntryCostPerShareLot = Nothing

                    CurrentBackTest.ExitCostPerShareLot = Nothing

            End Select

            ' Called after the fee fields are set and before optimizations are loaded from a copy
            ' of the order.
            CurrentBackTest.InitializeTest()

            'LOAD OPTIMIZATIONS

            LoadOptimizationsForCurrentBackTest()

        Else
            CurrentBackTest.InitializeTest()
        End If

        ' Raised on the worker thread for both new and continued runs.
        RaiseEvent OnInitializeCurrentBackTestComplete()

    End Sub

    Private Function TestIsComplete() As Boolean
        Return CurrentBackTest.TestIsComplete
    End Function

    ''' <summary>
    ''' Each pass processes the current day with IncrementTime and then advances the date.
    ''' Cancellation is checked before and after the day, so a stop during a day does not move the
    ''' backtest on to the next day.
    ''' </summary>
    Private Sub IncrementDay(ByVal bgw As BackgroundWorker)

        While Me.CurrentBackTest.TestIsComplete = False

            If bgw.CancellationPending Then Return

            IncrementTime(bgw)

            If bgw.CancellationPending Then Return

            ' Also reached after a weekend day, since IncrementTime returns early on weekends, so
            ' the date still advances past it.
            Me.CurrentBackTest.IncrementDay()
        End While

    End Sub

    ''' <summary>
    ''' Processes one trading day: prepares data and a new run, then steps through the day placing a
    ''' trade whenever no order is outstanding, closes positions if configured, and saves the day's
    ''' run and orders when no position remains open.
    ''' </summary>
    Private Sub IncrementTime(ByVal bgw As BackgroundWorker)

        Dim CurrentIntervalTimeOfDay As DateTime = Master.DataSourceContext.CurrentTime

        ' Master.DataSourceContext.CurrentTime is kept in step with the backtest by
        ' SetMasterDateTime; on a weekend no run row is created and nothing is recorded for the
        ' day.
        If MarketMath.IsWeekend(CurrentIntervalTimeOfDay) = True Then Exit Sub

        'Step 1
        InitializeDataPools()
        ' InitializeDataPools above starts and saves a new BackTestRun only when no practice
        ' position is open. ClearHistoricals then drops the charts held by both masters before the
        ' day's data is prepared.
        ClearHistoricals()
        CurrentBackTest.UpdateStatus()
        Me.CurrentBackTest.InitializeTimeOut()
        ' Number of trades placed so far today; it is checked against the daily limit before each
        ' increment.
        Dim _DailyTradeCount As Integer = 0

        ' With the End_Of_Day sell method, every practice order left from the previous day is
        ' cleared before the day begins.
        If CurrentBackTest.Sell_Method = BackTest.EnumSellMethods.End_Of_Day Then
            Master.Applications.Order.ClearPracticeOrders()
        End If

        'Repeat until time has eclipsed the trading day
        If Not Me.OkayToProceedWithTradingDay(bgw) Then
            CurrentBackTest.IncrementDaysSkipped(BackTest.EnumDaySkippedReason.Data_Priming_Request_TimedOut)
        Else
            ' Holds one high, low and entry-price snapshot per exit time for this day only;
            ' UpdateDayHighLowPrices fills it and PopulateDailyTradeInformation reads it.
            HighLowPrices.Clear()

            Me.CurrentBackTestRun.StampStart()


            ' Each pass is one time step, ended by CurrentBackTest.IncrementTime at the bottom of
            ' the loop.
            While Me.CurrentBackTest.IntradayTestIsComplete = False

                If bgw.CancellationPending Then Exit While

                Try

                    ' A new trade is considered only when the queue is empty and every listed
                    ' order is rejected or completely filled; otherwise quotes are still
                    ' synthesized so the pending orders see prices move.
                    If Me.OkayToPlaceTrade Then


                        ' Reaching the daily trade limit or the daily gain/loss bound ends the day
                        ' early, but the end-of-day closing and saving below still run. The count
                        ' passed is the number of trades already placed today, and the profit
                        ' checked is the current run's.
                        If CurrentBackTest.IsOverDailyLimit(_DailyTradeCount) OrElse CurrentBackTest.IsOverDailyGainLoss(CurrentBackTestRun.Profit) Then
                            Exit While
                        End If

                        ' Counted as soon as the trade is allowed, before the pause and before the
                        ' order is queued.
                        _DailyTradeCount += 1

                        ' Captures the time at which the trade became allowed; the pause below is
                        ' measured from this moment.
                        CurrentIntervalTimeOfDay = Me.CurrentBackTest.CurrentTime

                        ' Skipped at the first step of the day. With a pause of 5 and a captured
                        ' time of 10:00, time is advanced until at least 5 minutes separate
                        ' CurrentTime from 10:00; no quotes are synthesized and no orders
                        ' processed during those steps.
                        If Me.CurrentBackTest.Pause_Time_Between_Trades > 0 AndAlso CurrentBackTest.CurrentDayStartTime <> CurrentBackTest.CurrentTime Then
                            While Math.Abs(CurrentIntervalTimeOfDay.Subtract(CurrentBackTest.CurrentTime).TotalMinutes) < CurrentBackTest.Pause_Time_Between_Trades
                                If Not bgw.CancellationPending Then
                                    CurrentBackTest.IncrementTime()
                                Else
                                    Exit While
                                End If
                            End While
                        End If

                        ' Reset for each placed trade; On_OrderStateChange counts the executions
                        ' that follow.
                        CurrentBackTestRun.TotalOrdersExecuted = 0

                        ' Quotes are brought to the current time, possibly moved on by the pause,
                        ' before the order is reset and its pre-order task runs.
                        CheckHistoricalQuoteSyntheses()
                        CurrentBackTestRun.ResetHighLowPrices()

                        With Me.CurrentBackTest

                            ' Each placed trade gets a new group GUID, which On_OrderStateChange
                            ' stamps as BatchID on every execution that follows.
                            .OrderGroupGUID = Guid.NewGuid().ToString()

                            .Order.Reset()
                            .Order.ProcessPreOrderTask()
                            Master.Applications.Order.RemoveCancelledOrders()

                            ' The order is queued only when Reset_Order_Daily is set or the
                            ' practice order queue is empty, so a non-resetting order still
                            ' waiting in the queue is not queued twice.
                            If _OkayToAddNewOrders(CurrentBackTest) Then
                                Master.Applications.Order.AddToQue(CurrentBackTest.Order.Copy)
                            End If

                        End With

                    Else
                        ' Keeps synthesizing quotes on steps where no trade is placed, so queued
                        ' and open orders keep getting prices.
                        CheckHistoricalQuoteSyntheses()
                    End If

                    ' Runs on every step, whether or not a trade was placed.
                    ProcessDailyOrders()

                Catch exc As Exception

                End Try


                ' Time also advances after an exception caught in the step above, so one failing
                ' step does not stall the day; after a cancel request it does not advance.
                If bgw.CancellationPending = False Then
                    Me.CurrentBackTest.IncrementTime()
                End If

            End While

            ' Closing here clears the positions pool, which lets OkayToSaveData pass on the next
            ' line.
            If Me.CurrentBackTest.CloseAllTradesAtEndoDay Then
                CloseAllOpenPositions()
            End If

            ' With a position still open the run is neither stamped nor saved, and since
            ' InitializeDataPools also skips, the same run object continues into the next day.
            If OkayToSaveData() Then

                CurrentBackTestRun.StampEnd()
                ' Writes the day's filled orders and sets OrdersAssociated, which SaveTestData
                ' uses to decide whether to keep or delete the run.
                PopulateDailyTradeInformation()
                SaveTestData()

            End If

        End If

    End Sub

    ''' <summary>
    ''' True when Reset_Order_Daily is set, or when the practice account's order queue holds no
    ''' items.
    ''' </summary>
    Private Function _OkayToAddNewOrders(c As BackTest) As Boolean
        Return c.Reset_Order_Daily OrElse Not Master.DataManager.PoolOfOrderQue(Order.GetPracticeAccountIDShared).Items.Any
    End Function

    ''' <summary>
    ''' End-of-test processing, called from CloseAllPositions after the worker loop: closes
    ''' positions, stamps and writes the last day's orders, then applies the keep-day and
    ''' minimal-requirement filters.
    ''' </summary>
    Public Sub ProcessEndOfBackTest()
        CloseAllOpenPositions()
        CurrentBackTestRun.StampEnd()
        PopulateDailyTradeInformation()
        ProcessBackTestSummaryData()
    End Sub

    ''' <summary>
    ''' Two calls in CloseAllOpenPositions run these steps twice after the close requests are
    ''' issued.
    ''' </summary>
    Private Sub ProcessPendingOrders()

        With Master.Applications.Order
            .ProcessNonAccountGroupedOrders()
            .ProcessAllPracticeData()

        End With

    End Sub

    ''' <summary>
    ''' For every simulated quote with minute data, copies MinTick and Multiplier from the matching
    ''' real quote, synthesizes a quote at the current time, refreshes the other-interval charts at
    ''' whole minutes and records the order quote's high and low. Afterwards the historical pools
    ''' and open positions are updated with the new prices.
    ''' </summary>
    Private Sub CheckHistoricalQuoteSyntheses()

        Dim dt As HistoricalDataPointChain
        Dim MinimumTick As BackTest.EnumSimulated_Quote_Interval = CurrentBackTest.Simulated_Quote_Interval

        ' A one-minute span (60 seconds) passed to SynthesizeQuote.
        Dim TimeSpan1Minute As New TimeSpan(0, 0, 60)

        Dim RealMasterQuotes = RealMaster.Applications.Data.GetAllQuotes
        Dim SimulatedQuotes = Master.Applications.Data.GetAllQuotes
        Dim BidAskStyle = CurrentBackTest.Bid_Ask_Spread_Style
        Dim OrderQuote As Quote = CurrentBackTest.Order.Quote
        Dim MasterQuote As Quote
        ' Converted once per call, and the same seed is passed for every quote.
        Dim Seed As Single = CSng(CurrentBackTest.Seed)
        Dim posdt As List(Of AccountPosition)

        For Each q In SimulatedQuotes

            dt = GetChartData(q, True)


            If dt IsNot Nothing AndAlso dt.Data.Count > 0 Then


                ' FirstOrDefault gives Nothing when no real quote matches, and the next line
                ' dereferences the result, so every simulated quote with data needs a counterpart
                ' in RealMaster; OkayToProceedWithTradingDay fills the simulated pool from
                ' RealMaster's quotes.
                MasterQuote = RealMasterQuotes.FirstOrDefault(Function(rq) q.IsTheSame(rq))

                q.MinTick = MasterQuote.MinTick
                q.Multiplier = MasterQuote.Multiplier

                Master.Applications.Data.SynthesizeQuote(dt, q, CurrentBackTest.CurrentTime, TimeSpan1Minute, BidAskStyle, CDec(CurrentBackTest.Custom_Bid_Ask_Spread), CInt(CurrentBackTest.Custom_Bid_Ask_Size), CurrentBackTest.Quote_Volatility, Seed)

                ' Only whole minutes refresh the other charts: 10:15:00 does, 10:15:30 does not.
                If CurrentBackTest.CurrentTime.Second = 0 Then
                    AddHistoricalToList(dt, CurrentBackTest.CurrentTime, q)
                End If

                ' Only the backtest's order quote feeds the run's high and low, which
                ' UpdateDayHighLowPrices later captures at each exit.
                If q.IsTheSame(OrderQuote) Then
                    CurrentBackTestRun.InsertHighLowPrices(q)
                End If

            End If

        Next

        Master.DataManager.UpdateHistoricalData(SimulatedQuotes)
        ' The practice account's positions with null entries filtered out; Update runs only when
        ' at least one remains.
        posdt = Master.DataManager.PoolOfAccountPositions(Order.GetPracticeAccountIDShared).Items.Where(Function(p As AccountPosition) p IsNot Nothing).Cast(Of AccountPosition).ToList

        If posdt IsNot Nothing AndAlso posdt.Any Then
            Master.DataManager.Update(posdt)
        End If

    End Sub

    ''' <summary>
    ''' Returns the symbol of the first BackTestOrderList row for the run's backtest; with no rows
    ''' the Rows(0) access throws, the exception is caught and Nothing is returned.
    ''' </summary>
    Friend Function GetBackTestSymbol(br As BackTestRun) As String

        Try


            Dim qry As String = ""

            qry &= " Select Top 1 symbol "
            qry &= " From BackTestOrderList "
            ' SqlText doubles any single quote so the GUID stays inside the quoted SQL literal.
            qry &= String.Format("    Where BackTestGUID = '{0}' ", SqlText(br.BackTestGUID))

            Dim dt As DataTable = GSExecuteSQL(qry)

            Return CStr(dt.Rows(0).Item(0))

        Catch Exc As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' First drops the items marked for removal in every order-list pool, including the orders
    ''' PopulateDailyTradeInformation marks, then cancels orders whose conditions fire and processes
    ''' practice orders and the queue.
    ''' </summary>
    Private Sub ProcessDailyOrders()
        ' ToList copies the pool entries before ForEach runs over them.
        Master.DataManager(DataContainers.DataPoolManager.EnumServicesSubTypes.OrderList).ToList.ForEach(Sub(p) p.Value.RemoveAllByMarkedForRemoval())

        With Master.Applications.Order
            .CancelAllOrdersCancelledByConditions()
            .ProcessNonAccountGroupedOrders()
            .ProcessAllPracticeData()
            .ProcessAllNonFolderPracticeOrdersInQue()
        End With

    End Sub

    ''' <summary>
    ''' Builds a one-minute intraday request between s and e at current time t, routed as
    ''' HistoricalBackTest and tagged with this class's DataOwnerKey so that CleanDataRequest can
    ''' later unsubscribe it. Callers of GetChartData override Interval.
    ''' </summary>
    Friend Function GetDefaultHistQuoteDataRequest(ByVal q As Quote, ByVal s As Date, ByVal e As Date, ByVal t As Date) As HistoricalQuoteDataRequest

        Dim ChartRequest As New HistoricalQuoteDataRequest
        With ChartRequest

            .EndTime = e
            .StartTime = s
            .BarHistoryType = DataFeedArgument.ATBarHistoryType.BarHistoryIntraday
            .Quote = q
            .DataOwnerKey = Me.DataOwnerKey
            .Interval = Me.CurrentBackTest.Prefered_Trading_Interval
            .Time_Span = HistQuoteDataBaseRequest.EnumBarTimeSpan.EveryMinute
            .UseAutoTimeSpanForEndTime = False
            .UseAutoTimeSpanForStartTime = False
            .AppendsQuoteData = False
            .DataSourceContext.Route = AddInDataApplication.EnumDataSourceRoute.HistoricalBackTest
            .DataSourceContext.CurrentDayStartTime = .StartTime
            .DataSourceContext.CurrentDayEndTime = .EndTime
            .DataSourceContext.CurrentTime = t
            .ProcessQuoteRequest = False
            .SaveChartToDisk = True
            .AppendsQuoteData = False
        End With

        Return ChartRequest

    End Function

    Private Function GetOrdersForSymbol() As HistoricalDataPointChain
        Return GetOrdersForSymbol(False)
    End Function

    Private Function GetOrdersForSymbol(FromRealMaster As Boolean) As HistoricalDataPointChain
        Return GetChartData(CurrentBackTest.Order.Quote, FromRealMaster)
    End Function

    Private Function GetChartData(ByVal q As Quote, FromRealMaster As Boolean) As HistoricalDataPointChain
        Return GetChartData(q, FromRealMaster, HistQuoteDataBaseRequest.EnumBarInterval.EveryMinute)
    End Function

    ''' <summary>
    ''' Every chart request here spans the backtest's current day and is stamped with its current
    ''' time.
    ''' </summary>
    Private Function GetChartData(ByVal q As Quote, FromRealMaster As Boolean, interval As HistQuoteDataBaseRequest.EnumBarInterval) As HistoricalDataPointChain
        Dim ChartRequest As HistoricalQuoteDataRequest = GetDefaultHistQuoteDataRequest(q, CurrentBackTest.CurrentDayStartTime, CurrentBackTest.CurrentDayEndTime, CurrentBackTest.CurrentTime)

        With ChartRequest
            .Interval = interval
        End With

        Return GetChartData(ChartRequest, FromRealMaster)


    End Function

    ''' <summary>
    ''' FromREalMaster picks which master's data application answers the request: RealMaster for the
    ''' real bars, Master for the simulated chart.
    ''' </summary>
    Public Function GetChartData(e As HistQuoteDataBaseRequest, FromREalMaster As Boolean) As HistoricalDataPointChain

        If FromREalMaster Then

            Return RealMaster.Applications.Data.GetChartData(e)

        Else
            Return Master.Applications.Data.GetChartData(e)

        End If


    End Function

    ''' <summary>
    ''' Prepares the trading day: clears earlier data requests, applies the current optimization
    ''' values to the order, resets the simulated quotes and charts, and copies RealMaster's quotes
    ''' subscribed under this class's owner key into the simulated pool with their tick size and
    ''' multiplier.
    ''' </summary>
    Private Function OkayToProceedWithTradingDay(ByVal bgw As BackgroundWorker) As Boolean

        CleanDataRequest()
        GetOrdersForSymbol()
        ApplyOptimizationLoopStateToOrder()

        Master.Applications.Order.IgnoreOrderPlacementRequest = True
        Master.Applications.Order.IgnoreOrderPlacementRequest = False

        ' Marks every simulated quote as data-ready and zeroes its high, low, bid and ask
        ' extremes, so the day's extremes start from scratch.
        Master.DataManager.PoolOfQuotes.Items.ToList.ForEach(Sub(v As Quote)
                                                                 With v
                                                                     .IsDataReady = True
                                                                     .high = 0
                                                                     .low = 0
                                                                     .lowAsk = 0
                                                                     .lowBid = 0
                                                                     .highAsk = 0
                                                                     .highBid = 0
                                                                 End With
                                                             End Sub)

        Dim _PrimeDataReturn As Boolean
        Dim Charts = Master.DataManager.PoolOfCharts.Items

        If Charts.Count > 0 Then
            ' Empties the data of every chart in the simulated pool while keeping the chart
            ' objects.
            For Each f As HistoricalDataPointChain In Charts
                f.Clear()
            Next
        End If

        ' Only real quotes subscribed under this class's owner key are copied into the simulated
        ' pool.
        Dim RealQuotes = RealMaster.DataManager.PoolOfQuotes.GetBySubscription(Me.DataOwnerKey)

        If RealQuotes.Count > 0 Then
            Master.DataManager.PoolOfQuotes.CopyFrom(RealQuotes)
            ' A pool quote with no real match throws when MasterQuote is dereferenced; the
            ' exception is caught, so that quote keeps its own MinTick and Multiplier.
            Master.DataManager.PoolOfQuotes.Items.ForEach(Sub(poolQuote As Quote)
                                                              Try
                                                                  Dim MasterQuote As Quote = CType(RealQuotes.FirstOrDefault(Function(p) p.IsTheSame(poolQuote)), Quote)
                                                                  With poolQuote
                                                                      .MinTick = MasterQuote.MinTick
                                                                      .Multiplier = MasterQuote.Multiplier
                                                                  End With
                                                              Catch ex As Exception

                                                              End Try
                                                          End Sub)
        End If

        _PrimeDataReturn = True
        Return _PrimeDataReturn

    End Function

    ''' <summary>
    ''' Unsubscribes this owner key from RealMaster's quote, chart and chart-request pools, then
    ''' removes whatever those pools now report as unsubscribed. In the simulated master, charts
    ''' that are not data-ready are marked and removed.
    ''' </summary>
    Public Sub CleanDataRequest()

        With RealMaster.DataManager
            .PoolOfQuotes.UnSubscribeOnly(Me.DataOwnerKey)
            .PoolOfCharts.UnSubscribeOnly(Me.DataOwnerKey)
            .PoolOfChartsRequest.UnSubscribeOnly(Me.DataOwnerKey)

            ' Runs after all three unsubscribe calls, so items whose subscription ended above are
            ' dropped in this pass.
            .PoolOfQuotes.RemoveAllUnSubscribed()
            .PoolOfCharts.RemoveAllUnSubscribed()
            .PoolOfChartsRequest.RemoveAllUnSubscribed()
        End With

        With Master.DataManager
            .PoolOfCharts.Items.ToList.Where(Function(h As HistoricalDataPointChain) h IsNot Nothing AndAlso Not h.IsDataReady).ToList.ForEach(Sub(h As HistoricalDataPointChain) h.MarkForRemoval())
            .PoolOfCharts.RemoveAllByMarkedForRemoval()
        End With

    End Sub

#End Region

    ''' <summary>
    ''' True when the count below is zero.
    ''' </summary>
    Private Function HistoricalDataRequestsComplete() As Boolean
        Return Me.CountNumberOfHistoricalDataRequestsStillReady = 0
    End Function


    ''' <summary>
    ''' Adds RealMaster's backtest-route chart requests not marked for removal to its backtest-route
    ''' charts that are not yet data-ready; the quote count adds nothing.
    ''' </summary>
    Private Function CountNumberOfHistoricalDataRequestsStillReady() As Integer

        Dim ChartRequestsCount As Integer
        Dim QuoteRequestsCount As Integer
        Dim ChartCount As Integer

        With RealMaster.DataManager
            Try
                ChartRequestsCount = .PoolOfChartsRequest.Items.ToList.Where(Function(x As HistQuoteDataBaseRequest) x IsNot Nothing AndAlso x.DataSourceRoute = AddInDataApplication.EnumDataSourceRoute.HistoricalBackTest AndAlso Not x.MarkedForRemoval).Count

                If .PoolOfCharts.Items.Count > 0 Then
                    ChartCount = .PoolOfCharts.Items.ToList.Where(Function(x As HistoricalDataPointChain) x IsNot Nothing AndAlso x.DataSourceRoute = AddInDataApplication.EnumDataSourceRoute.HistoricalBackTest AndAlso Not x.IsDataReady).Count
                End If

                If .PoolOfQuotes.Items.Count > 0 Then
                    QuoteRequestsCount = 0
                End If

            Catch ex As Exception
                ' A failure while counting gives a count of 1, so HistoricalDataRequestsComplete
                ' reports the requests as unfinished.
                ChartRequestsCount = 1
            End Try
        End With

        Return ChartRequestsCount + QuoteRequestsCount + ChartCount

    End Function

#End Region

#Region " Master Events "

#Region " Backtest "

    ''' <summary>
    ''' Copies the backtest's current time and day bounds into Master.DataSourceContext, which the
    ''' weekend check and the data requests read; the three handlers below call it so the context
    ''' follows every step.
    ''' </summary>
    Private Sub SetMasterDateTime()
        With Master.DataSourceContext
            .CurrentTime = _CurrentBackTest.CurrentTime
            .CurrentDayStartTime = _CurrentBackTest.CurrentDayStartTime
            .CurrentDayEndTime = _CurrentBackTest.CurrentDayEndTime
        End With
    End Sub

    Private Sub _CurrentBackTest_AfterInitializeTest() Handles _CurrentBackTest.AfterInitializeTest
        SetMasterDateTime()
    End Sub

    Private Sub OnIncrementDay() Handles _CurrentBackTest.OnIncrementDay
        SetMasterDateTime()
    End Sub

    ''' <summary>
    ''' OnIncrementTime is raised after the context is updated, so its handlers see the new time;
    ''' during a run this happens on the worker thread.
    ''' </summary>
    Private Sub _CurrentBackTest_OnIncrementTime() Handles _CurrentBackTest.OnIncrementTime
        SetMasterDateTime()
        RaiseEvent OnIncrementTime()
    End Sub

#End Region


#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Resets the backtest and empties the order queue, order list and account position pools.
    ''' </summary>
    Public Sub Reset()
        _CurrentBackTest.Reset()

        Master.DataManager.ClearPoolsByAccount(DataContainers.DataPoolManager.EnumServicesSubTypes.Order_Que)
        Master.DataManager.ClearPoolsByAccount(DataContainers.DataPoolManager.EnumServicesSubTypes.OrderList)
        Master.DataManager.ClearPoolsByAccount(DataContainers.DataPoolManager.EnumServicesSubTypes.AccountPositions)

    End Sub

    Private Sub Raise_OnReset() Handles _CurrentBackTest.OnReset
        RaiseEvent OnReset()
    End Sub

    ''' <summary>
    ''' Initializes the current backtest object and then notifies listeners.
    ''' </summary>
    Private Sub InitializeBackTest()
        _CurrentBackTest.Initialize()
        RaiseEvent OnInitializeCurrentBackTest()
    End Sub

#End Region

#Region " New Back Test "

    ''' <summary>
    ''' Creates the database and its five tables, then migrates when the stored version is not 26.
    ''' Each type's fields are ensured, then ALTER commands are chosen by version thresholds. Stored
    ''' version 22 runs the below-23, below-24 and below-25 groups in that order; stored version 24
    ''' runs only the below-25 group. Any failure is logged and OnInitializeDatabase is still
    ''' raised.
    ''' </summary>
    Private Sub InitializeDatabase()
        'Create the db

        Try
            Dim dbase As DatabaseApplication = Master.Applications.Database
            dbase.CreateNewDataBase(Me.DBName)
            dbase.CreateNewTable(Me.DBName, New VersionInfo, Me.DBPassword)
            dbase.CreateNewTable(Me.DBName, New BackTest, Me.DBPassword)
            dbase.CreateNewTable(Me.DBName, New BackTestRun, Me.DBPassword)
            dbase.CreateNewTable(Me.DBName, New BackTestOrderList, Me.DBPassword)
            dbase.CreateNewTable(Me.DBName, New BackTestBrokerCost, Me.DBPassword)


            Dim v_Current As New VersionInfo
            Dim v_New As New VersionInfo

            ' Target schema version; a stored version equal to this string skips the migration.
            v_New.Version = CStr(26)


            v_Current = Master.Applications.Database.GetVersion(Me.DBName, Me.DBPassword)

            ' The CDbl conversions below need the stored version to be numeric text; a non-numeric
            ' value throws into the outer Catch, and the new version is then not saved.
            If v_Current.Version <> v_New.Version Then
                With Master.Applications.Database

                    .EnsureFieldsExist(Me.DBName, New VersionInfo, Me.DBPassword)
                    .EnsureFieldsExist(Me.DBName, New BackTest, Me.DBPassword)
                    .EnsureFieldsExist(Me.DBName, New BackTestRun, Me.DBPassword)
                    .EnsureFieldsExist(Me.DBName, New BackTestOrderList, Me.DBPassword)
                    .EnsureFieldsExist(Me.DBName, New BackTestBrokerCost, Me.DBPassword)


                End With

                Dim cmds As New List(Of String)

                If CDbl(v_Current.Version) < 8 Then
                    cmds.Add("ALTER TABLE [BackTest] DROP COLUMN [Maximum_Custom_Bid_Ask_Spread]")
                End If

                If CDbl(v_Current.Version) < 23 Then

                    cmds.Add("ALTER TABLE [BackTest] ADD [Fee_Structure] int  NULL")


                    cmds.Add("ALTER TABLE [BackTest] ALTER COLUMN [Entry_Fee] real NULL")
                    cmds.Add("ALTER TABLE [BackTest] ALTER COLUMN [Exit_Fee] real  NULL")

                    cmds.Add("ALTER TABLE [BackTest] ALTER COLUMN [Entry_Fee_Per_Share_Lots] real NULL")
                    cmds.Add("ALTER TABLE [BackTest] ALTER COLUMN [Exit_Fee_Per_Share_Lots] real NULL")
                    cmds.Add("ALTER TABLE [BackTest] ALTER COLUMN [Maximum_Custom_Bid_Ask_Spread] real NULL ")

                    cmds.Add("ALTER TABLE [BackTestBrokerCost] ALTER COLUMN [ExitCostPerShareLot] real NULL ")
                    cmds.Add("ALTER TABLE [BackTestBrokerCost] ALTER COLUMN [EntryCostPerShareLot] real NULL ")

                    cmds.Add("ALTER TABLE [BackTestRun] ALTER COLUMN [HighestPrice] real  NULL  ")
                    cmds.Add("ALTER TABLE [BackTestRun] ALTER COLUMN [LowestPrice] real NULL ")


                End If

                If CDbl(v_Current.Version) < 24 Then
                    cmds.Add("ALTER TABLE [BackTestOrderList] ADD [Reset_Order_Daily] bit NULL")
                End If


                If CDbl(v_Current.Version) < 25 Then

                    ' When both groups run, these follow the below-23 changes and turn the same
                    ' columns from real into DECIMAL(18,5).
                    cmds.Add("ALTER TABLE [BackTest] ALTER COLUMN [Entry_Fee] DECIMAL(18,5) NULL")
                    cmds.Add("ALTER TABLE [BackTest] ALTER COLUMN [Exit_Fee] DECIMAL(18,5)  NULL")

                    cmds.Add("ALTER TABLE [BackTest] ALTER COLUMN [Entry_Fee_Per_Share_Lots] DECIMAL(18,5) NULL")
                    cmds.Add("ALTER TABLE [BackTest] ALTER COLUMN [Exit_Fee_Per_Share_Lots] DECIMAL(18,5) NULL")
                    cmds.Add("ALTER TABLE [BackTest] ALTER COLUMN [Maximum_Custom_Bid_Ask_Spread] DECIMAL(18,5) NULL")
                    cmds.Add("ALTER TABLE [BackTest] ALTER COLUMN [Pause_Time_Between_Trades] DECIMAL(18,5) NULL")

                    cmds.Add("ALTER TABLE [BackTestBrokerCost] ALTER COLUMN [ExitCostPerShareLot] DECIMAL(18,5) NULL")
                    cmds.Add("ALTER TABLE [BackTestBrokerCost] ALTER COLUMN [EntryCostPerShareLot] DECIMAL(18,5) NULL")

                    cmds.Add("ALTER TABLE [BackTestRun] ALTER COLUMN [HighestPrice] DECIMAL(18,5)  NULL")
                    cmds.Add("ALTER TABLE [BackTestRun] ALTER COLUMN [LowestPrice] DECIMAL(18,5) NULL")

                    cmds.Add("ALTER TABLE [BackTestOrderList] ALTER COLUMN [HighestPrice] DECIMAL(18,5)  NULL")
                    cmds.Add("ALTER TABLE [BackTestOrderList] ALTER COLUMN [LowestPrice] DECIMAL(18,5) NULL")

                    cmds.Add("ALTER TABLE [BackTestOrderList]  ALTER COLUMN [DrawUp]  DECIMAL(18,5) NULL")
                    cmds.Add("ALTER TABLE [BackTestOrderList]  ALTER COLUMN [DrawDown]  DECIMAL(18,5) NULL")

                    cmds.Add("ALTER Table [BackTestOrderList] ALTER COLUMN [filledQuantity] int NULL ")
                    cmds.Add("ALTER Table [BackTestOrderList] ALTER COLUMN [orderedQuantity] int NULL ")

                    cmds.Add("ALTER TABLE [BackTestOrderList]  ALTER COLUMN  [executedPrice] DECIMAL(18,5) NULL")

                End If

                ' Each command runs on its own and failures are dropped, so one ALTER that cannot
                ' apply does not stop the rest or the version update.
                For Each cmd In cmds
                    Try
                        Master.Applications.Database.Execute(Me.DBName, cmd, Me.DBPassword)
                    Catch Exc As Exception

                    End Try

                Next

                ' The version row is saved under the fixed ItemGUID "0000".
                v_Current.Version = v_New.Version
                v_Current.ItemGUID = "0000"
                Master.Applications.Database.SaveObject(Me.DBName, v_Current, Me.DBPassword)
            End If


        Catch ex As Exception
            DebugMessage.DumpDebugInformation(ex, "InitializeDatabase")
        End Try

        RaiseEvent OnInitializeDatabase()

    End Sub

    ''' <summary>
    ''' Database setup comes before the backtest is initialized; an exception in either is logged
    ''' and not rethrown.
    ''' </summary>
    Public Sub Initialize()

        Try
            InitializeDatabase()
            InitializeBackTest()
        Catch ex As Exception
            DebugMessage.DumpDebugInformation(ex, "Initialize")
        End Try

    End Sub

    Private Sub SaveCurrentBackTest()

        Master.Applications.Database.SaveObject(Me.DBName, Me._CurrentBackTest, Me.DBPassword)
    End Sub

    ''' <summary>
    ''' Asks for a name and saves a copy of the current backtest under it, then loads the copy. A
    ''' name equal to the current title is refused.
    ''' </summary>
    Public Sub SaveBackTestAs()

        Dim oldName As String = Me._CurrentBackTest.Title
        Dim Name As String = InputBox("Enter backtest name", "Save As...", oldName)

        If Name = oldName Then

            System.Windows.MessageBox.Show("Cannot save new backtest with same name")
            Exit Sub

        Else

            oldName = Name
            ' A String compared with Nothing in VB is equal to an empty string, so an empty entry
            ' and a cancelled InputBox both get this message.
            If oldName = Nothing Then

                System.Windows.MessageBox.Show("Cannot save new backtest without valid name")
                Exit Sub

            Else
                RaiseEvent BeforeSaveBackTest()

                Dim newBackTest As New BackTest

                ' The new BackTest is filled from the current one's saved form, so it starts with
                ' the same settings.
                newBackTest.Load(Me._CurrentBackTest.Save)

                newBackTest.Title = oldName
                ' A new GUID keeps the copy from replacing the original's database row.
                newBackTest.RenewGUID()


                Master.Applications.Database.SaveObject(Me.DBName, newBackTest, Me.DBPassword)


                RaiseEvent AfterSaveBackTest()

                ' LoadBackTest stops any running test and may defer the load until the worker
                ' ends.
                LoadBackTest(newBackTest)

            End If
        End If

    End Sub

    Public Sub SaveBackTest()
        RaiseEvent BeforeSaveBackTest()
        SaveCurrentBackTest()
        RaiseEvent AfterSaveBackTest()

        ' Also records this backtest in LastBackTest.ibt so LoadLastBackTestLoaded can reopen it.
        SaveLastBackTestLoaded()

    End Sub

    Public Sub DeleteBackTest()
        DeleteBackTest(Me._CurrentBackTest)
    End Sub

    Public Sub Clean()
        Clean(_CurrentBackTest)
    End Sub

    ''' <summary>
    ''' Deletes the backtest's order rows, then its run rows, then shrinks the database file.
    ''' </summary>
    Private Sub DeleteRunData(e As BackTest)
        Dim qry As String = String.Format("DELETE FROM BackTestOrderList WHERE BackTestGUID = '{0}'", SqlText(e.ItemGUID))
        Master.Applications.Database.Execute(Me.DBName, qry, Me.DBPassword)

        qry = String.Format("DELETE FROM BackTestRun WHERE BackTestGUID = '{0}'", SqlText(e.ItemGUID))
        Master.Applications.Database.Execute(Me.DBName, qry, Me.DBPassword)
        Master.Applications.Database.Shrink(Me.DBName, Me.DBPassword)
        qry = Nothing
    End Sub

    Public Sub Clean(e As BackTest)
        DeleteRunData(e)
        RaiseEvent OnCleanBackTest()
    End Sub

    ''' <summary>
    ''' Removes the BackTest row itself as well as its order and run rows.
    ''' </summary>
    Public Sub DeleteBackTest(ByVal e As BackTest)
        Master.Applications.Database.Remove(Me.DBName, e, Me.DBPassword)
        DeleteRunData(e)
        RaiseEvent OnDeleteBackTest()
    End Sub

    ''' <summary>
    ''' Requests a stop first; if the worker is still running, this same method is stored in
    ''' AfterStop and runs again from RunWorkerCompleted once the worker ends.
    ''' </summary>
    Public Sub CreateNewBackTest()
        Me.StopTest()
        If IsRunning() Then
            AfterStop = AddressOf CreateNewBackTest
            Exit Sub
        End If
        ' CopyFrom a fresh BackTest resets the contents while the WithEvents field keeps the same
        ' object and its handlers.
        Me._CurrentBackTest.CopyFrom(New BackTest)
        RaiseEvent OnCreateNewBackTest()
        Me.Initialize()
    End Sub

#End Region

#Region " Load BackTest "

    ''' <summary>
    ''' Reads the backtest with the given ItemGUID from the database; no result table or no matching
    ''' row gives Nothing.
    ''' </summary>
    Friend Function GetBacktest(ByVal ItemGUID As String) As BackTest

        Dim BT As New BackTest
        BT.ItemGUID = ItemGUID

        Dim QRY As String = String.Format("Select * FROM BackTest WHERE ItemGUID='{0}'", SqlText(BT.ItemGUID))

        Dim dt = DirectCast(Master.Applications.Database.Execute(Me.DBName, QRY, Me.DBPassword), DataTable)

        ' Execute's result is cast to DataTable, and a missing result returns Nothing before any
        ' row is read.
        If dt Is Nothing Then Return Nothing
        If dt.Rows.Count = 0 Then Return Nothing

        BT.ReadFrom(dt.Rows(0))

        Return BT
    End Function

    ''' <summary>
    ''' Returns every stored backtest ordered by Title, each built from its row.
    ''' </summary>
    Friend Function GetAllBacktest() As List(Of BackTest)

        Dim lst As New List(Of BackTest)

        Dim QRY As String = String.Format("Select * FROM BackTest ORDER BY Title")

        Dim dt = DirectCast(Master.Applications.Database.Execute(Me.DBName, QRY, Me.DBPassword), DataTable)

        For Each dr As DataRow In dt.Rows
            lst.Add(New BackTest(dr))
        Next

        Return lst


    End Function

    ''' <summary>
    ''' Nothing or the backtest already loaded (same ItemGUID) is ignored.
    ''' </summary>
    Friend Sub LoadBackTest(ByVal b As BackTest)
        If b Is Nothing Then Exit Sub
        If b.ItemGUID = Me._CurrentBackTest.ItemGUID Then Exit Sub

        ' The backtest is read fresh from the database by GUID instead of taking b's in-memory
        ' values.
        Dim NewBackTest As BackTest = Me.GetBacktest(b.ItemGUID)

        ' This only requests cancellation; while the worker runs, the load waits for it to finish.
        Me.StopTest()
        If IsRunning() Then
            ' The closure captures b, so the deferred call repeats the whole method, including the
            ' database read and the GUID check.
            AfterStop = Sub() LoadBackTest(b)
            Exit Sub
        End If

        ' Replaces the contents of the current object, keeping the WithEvents handlers attached.
        Me._CurrentBackTest.CopyFrom(NewBackTest)

        InitializeBackTest()

        RaiseEvent OnLoadNewBackTest()


        SaveLastBackTestLoaded()

    End Sub

#End Region

    ''' <summary>
    ''' Runs at the end of DoWork: end-of-test processing first, then FinalizeTest on the backtest.
    ''' </summary>
    Private Sub CloseAllPositions()

        Me.ProcessEndOfBackTest()

        _CurrentBackTest.FinalizeTest()
    End Sub

#Region " Order App "


    ''' <summary>
    ''' Handles each execution from the order application. Rejected orders are ignored. Every other
    ''' execution is counted; entries record the entry price, while stop-loss, target-profit and
    ''' other exiting orders capture the day's high and low and update profit on both the backtest
    ''' and the run. Fees and the running P/L are updated for every counted execution.
    ''' </summary>
    Private Sub On_OrderStateChange(o As OrderList) Handles _OrderApp.OnOrderExecuted

        If o.IsRejected Then Exit Sub
        o.BatchID = Me.CurrentBackTest.OrderGroupGUID

        Me.CurrentBackTest.TotalTrades_PerRun += 1

        Dim pdetails As IntradayDetails = Nothing

        ' Intraday win/loss figures are computed only for non-entry orders; for entries pdetails
        ' stays Nothing and is not used.
        If o.OrderPointType <> OrderBase.EnumOrderPointType.Entry Then
            pdetails = Me.GetIntradyInfo
        End If

        Select Case o.OrderPointType

            Case OrderBase.EnumOrderPointType.Entry

                With Me.CurrentBackTest
                    .TotalEntrys_PerRun += 1
                End With
                With Me.CurrentBackTestRun
                    .LastEntryPrice = o.executedPrice
                End With

            Case OrderBase.EnumOrderPointType.StopLoss

                ' The snapshot is keyed by the execution time; PopulateDailyTradeInformation later
                ' looks it up with the same order's orderExecutedTime.
                Me.UpdateDayHighLowPrices(o.orderExecutedTime)

                With Me.CurrentBackTest
                    .TotalStopped_PerRun += 1
                    .CalcProfitLoss(pdetails)
                End With

                Me.CurrentBackTestRun.CalcProfitLoss(pdetails)

            Case OrderBase.EnumOrderPointType.TargetProfit

                Me.UpdateDayHighLowPrices(o.orderExecutedTime)
                With Me.CurrentBackTest
                    .TotalTargetsHit_PerRun += 1
                    .CalcProfitLoss(pdetails)
                End With
                Me.CurrentBackTestRun.CalcProfitLoss(pdetails)

            Case Else

                If o.IsExitingTrade = True Then
                    Me.UpdateDayHighLowPrices(o.orderExecutedTime)
                    Me.CurrentBackTest.CalcProfitLoss(pdetails)
                    Me.CurrentBackTestRun.CalcProfitLoss(pdetails)

                End If
        End Select

        With Me.CurrentBackTestRun
            .TotalOrdersExecuted += 1
            .StrategyIndex = Convert.ToInt32(CurrentBackTest.Optimizations.CurrentExperiment)
        End With

        With Me.CurrentBackTest

            ' Fees for one order at its filled quantity, added to the running total.
            .TotalFees += .GetTotalFees(1, CInt(o.filledQuantity))

            .UpdateRunningPL(Me.CurrentBackTestRun)


            .UpdateStatus()
        End With

    End Sub

    ''' <summary>
    ''' The event's ByRef argument lets this handler write True back to the order application that
    ''' raised it.
    ''' </summary>
    Private Sub _OnOrderExecutedDuringCustomPrimmingRequest(ByRef Executedorder As Boolean) Handles _OrderApp.OnRemovePracticeOrderOverLimit
        Executedorder = True
    End Sub

#End Region

#Region " Base App "

#Region " Dispose "

    ''' <summary>
    ''' Disposes the order application and drops the references to it, RealMaster and the backtest.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)

        Me._OrderApp.Dispose()
        Me._OrderApp = Nothing
        Me.RealMaster = Nothing

        ' Assigning Nothing to a WithEvents field also detaches its event handlers.
        Me._CurrentBackTest = Nothing
    End Sub

#End Region

#End Region

#Region " Private functions "

#Region " General Data Handlings "

    ''' <summary>
    ''' Runs at the start of each day, but only when no practice position is open; it creates and
    ''' saves a new run for the day's bounds and the current optimization loop state, plus a
    ''' broker-cost record of the fees fixed for this run.
    ''' </summary>
    Private Sub InitializeDataPools()

        If OkayToSaveData() = False Then Exit Sub

        _CurrentBackTestRun = New BackTestRun
        Dim x As BackTestBrokerCost

        With _CurrentBackTestRun

            .StartTimeOfDay = CurrentBackTest.CurrentDayStartTime
            .EndTimeOfDay = CurrentBackTest.CurrentDayEndTime
            .BackTestGUID = CurrentBackTest.ItemGUID
        End With

        ' The loop state saved with each run records which optimization values the day was traded
        ' with.
        _CurrentBackTestRun.LoopState = CurrentBackTest.Optimizations.GetCurrentLoopState()

        Master.Applications.Database.SaveObject(DBName, _CurrentBackTestRun, DBPassword)


        x = New BackTestBrokerCost
        With x
            .BackTestGUID = CurrentBackTest.ItemGUID
            .EntryCost = CDec(CurrentBackTest.ActualEntryFee)
            .ExitCost = CDec(CurrentBackTest.ActualExitFee)
            .EntryCostPerShareLot = CurrentBackTest.EntryCostPerShareLot
            .ExitCostPerShareLot = CurrentBackTest.ExitCostPerShareLot
            ' The cost record takes the backtest's ItemGUID as its own key, so every day writes a
            ' record under the same key.
            .ItemGUID = CurrentBackTest.ItemGUID
        End With

        Master.Applications.Database.SaveObject(DBName, x, DBPassword)
    End Sub

    ''' <summary>
    ''' Order matters: ClearAssociatedData deletes runs first, and ClearDailyData then deletes the
    ''' order rows whose run no longer exists.
    ''' </summary>
    Private Sub ProcessBackTestSummaryData()
        ClearAssociatedData()
        ClearDailyData()
    End Sub

    ''' <summary>
    ''' A run with no associated orders is deleted unless KeepDailyDataWithNoOrders is set;
    ''' otherwise its close style is set from the order quote's chart and the run is saved again.
    ''' </summary>
    Private Sub SaveTestData()

        _CurrentBackTestRun.StrategyIndex = Convert.ToInt32(Me.CurrentBackTest.Optimizations.CurrentExperiment)

        ' OrdersAssociated is counted in PopulateDailyTradeInformation, which runs just before
        ' this.
        If _CurrentBackTestRun.OrdersAssociated <= 0 AndAlso (Not _CurrentBackTest.KeepDailyDataWithNoOrders) Then

            'Remove backtest run because there are no trades
            Master.Applications.Database.Remove(DBName, _CurrentBackTestRun, DBPassword)

        Else
            'End backtest run 
            _CurrentBackTestRun.SetCloseStyle(GetOrdersForSymbol())
            Master.Applications.Database.SaveObject(DBName, _CurrentBackTestRun, DBPassword)

        End If


    End Sub

    ''' <summary>
    ''' True only when the practice order queue is empty and every listed order is rejected or
    ''' completely filled. One partly filled, unrejected order in the list makes the count 1 and the
    ''' result False.
    ''' </summary>
    Private Function OkayToPlaceTrade() As Boolean

        'Redo this so that it checks quantities of shares
        Dim _OrderListCount As Boolean = Master.DataManager.PoolOfOrderQue(Order.GetPracticeAccountIDShared).Items.Count = 0

        If _OrderListCount Then
            Dim _OrderCompleteCount As Integer =
                    Master.DataManager.PoolOfOrderList(Order.GetPracticeAccountIDShared).Items.Where(
                    Function(o As OrderList) o IsNot Nothing AndAlso
                                Not o.IsRejected AndAlso
                                Not o.IsCompletelyFilled).
                    Count

            Return _OrderCompleteCount = 0
        Else
            ' Here the queue is not empty, so this returns False.
            Return _OrderListCount
        End If
    End Function

    ''' <summary>
    ''' When any listed order is completely filled, every order's ProcessedQuantity is zeroed and
    ''' CalculateWinLoss runs over the filled orders at the current time; otherwise an empty
    ''' IntradayDetails is returned.
    ''' </summary>
    Friend Function GetIntradyInfo() As IntradayDetails

        Dim pdetail = Master.DataManager.PoolOfOrderList(Order.GetPracticeAccountIDShared)
        If pdetail.Items.Count > 0 AndAlso pdetail.Items.Any(Function(o As OrderList) o.IsCompletelyFilled()) Then
            pdetail.Items.ForEach(Sub(o As OrderList)
                                      ' Zeroed before each calculation, so repeated calls within a
                                      ' day start from the same state.
                                      o.ProcessedQuantity = 0
                                  End Sub)
            Return Master.Applications.Order.CalculateWinLoss(pdetail.Items.Where(Function(o As OrderList) o IsNot Nothing AndAlso o.IsCompletelyFilled).Cast(Of OrderList).ToList, Me.CurrentBackTest.CurrentTime)
        Else
            Return New IntradayDetails
        End If

    End Function

    ''' <summary>
    ''' Writes the practice account's filled orders as BackTestOrderList rows in one batch insert,
    ''' sets the run's profit and order counts, and then removes every listed order from the pool.
    ''' Nothing happens unless at least one order is completely filled, and any exception is caught
    ''' and dropped.
    ''' </summary>
    Private Sub PopulateDailyTradeInformation()

        Try
            With Master.DataManager.PoolOfOrderList(Order.GetPracticeAccountIDShared)
                If .Items.Count > 0 Then

                    If .Items.Any(Function(o As OrderList) o.IsCompletelyFilled) Then

                        Dim ta As BackTestOrderList = New BackTestOrderList
                        Dim _DailyTrade As DataTable = Master.Applications.Database.GetEmptyTable(DBName, ta, Me.DBPassword)
                        Dim _DailyRow As DataRow

                        Dim Strategyindex As Integer = Convert.ToInt32(Me.CurrentBackTest.Optimizations.CurrentExperiment)

                        Dim _PLL As IntradayDetails = GetIntradyInfo()
                        ' The run's profit is the intraday market value over all completely filled
                        ' orders.
                        CurrentBackTestRun.Profit = _PLL.IntradayMarketValue

                        CurrentBackTestRun.StrategyIndex = Strategyindex
                        ' Not applies to the whole comparison, so the imbalance is True when sells
                        ' and buys differ.
                        CurrentBackTestRun.OrderImbalance = Not _PLL.Sells = _PLL.Buys

                        .Items.ToList.ForEach(Sub(o As OrderList)

                                                  If o IsNot Nothing AndAlso o.IsCompletelyFilled AndAlso Not o.IsRejected AndAlso Not o.IsCancelled Then

                                                      CurrentBackTestRun.OrdersAssociated += 1
                                                      CurrentBackTestRun.CompletelyExecuted += 1
                                                      _DailyRow = _DailyTrade.NewRow
                                                      ta = New BackTestOrderList(o)


                                                      With ta


                                                          .BackTestGUID = CurrentBackTest.ItemGUID
                                                          .BackTestRunGUID = CurrentBackTestRun.ItemGUID
                                                          .StrategyIndex = Strategyindex

                                                          .ReIssueGUID()

                                                      End With


                                                      ' Only exiting orders with a snapshot at their exact
                                                      ' execution time get high, low, draw-up and
                                                      ' draw-down values.
                                                      If o.IsExitingTrade AndAlso HighLowPrices.Any Then
                                                          If HighLowPrices.ContainsKey(o.orderExecutedTime) Then

                                                              Dim highLowEntry = HighLowPrices(o.orderExecutedTime)

                                                              ' Element 2 is the last entry price captured in the
                                                              ' snapshot, not the exit's own price. Long example:
                                                              ' entry 50, highest 52, lowest 49 gives DrawUp 2 and
                                                              ' DrawDown -1; short example: entry 50, lowest 48,
                                                              ' highest 51 gives DrawUp 2 and DrawDown -1.
                                                              Dim execPrice As Single = highLowEntry(2)

                                                              ta.HighestPrice = highLowEntry(0)
                                                              ta.LowestPrice = highLowEntry(1)


                                                              'get draw up and draw down
                                                              'setup exit details

                                                              If ta.IsSoldShort Then
                                                                  'remember you are short below excutive price and above highest  
                                                                  ta.DrawUp = execPrice - ta.LowestPrice
                                                                  ta.DrawDown = execPrice - ta.HighestPrice
                                                                  ' Drawdown has negative value
                                                                  'if you have a positive value then add price so it moves down
                                                              Else
                                                                  'remember you are long below the highest and above the lowest
                                                                  ta.DrawUp = ta.HighestPrice - execPrice
                                                                  ta.DrawDown = ta.LowestPrice - execPrice

                                                                  ' Drawdown has negative value
                                                                  'if you have a positive value then subtract price so it moves down
                                                              End If


                                                          End If
                                                      End If

                                                      ta.WriteToRow(_DailyRow)
                                                      _DailyTrade.Rows.Add(_DailyRow)

                                                  End If

                                                  ' Every non-null order is marked, filled or not, so
                                                  ' the RemoveAllByMarkedForRemoval call below empties
                                                  ' the day's list.
                                                  If o IsNot Nothing Then o.MarkForRemoval()
                                              End Sub)

                        If _DailyTrade.Rows.Count > 0 Then
                            ' The table name comes from the last BackTestOrderList built; every
                            ' instance maps to the same table.
                            _DailyTrade.TableName = ta.GetDatabaseTableName
                            Master.Applications.Database.Insert(Me.DBName, Me.DBPassword, _DailyTrade)
                        End If


                        Me.CurrentBackTest.UpdateRunningPL(CurrentBackTestRun)
                        Me.CurrentBackTest.UpdateStatus()
                        .RemoveAllByMarkedForRemoval()
                    End If
                End If
            End With

        Catch exc As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Issues close orders for every account with positions and processes pending orders twice; the
    ''' queue and position pools are then emptied in every case, which lets OkayToSaveData pass.
    ''' </summary>
    Private Sub CloseAllOpenPositions()

        If Master.DataManager.PoolOfAccountPositions(Order.GetPracticeAccountIDShared).Items.Count > 0 Then

            CloseAllOpenPositionsByAccount()

            ProcessPendingOrders()
            ProcessPendingOrders()

        End If

        Master.DataManager.ClearPoolsByAccount(DataContainers.DataPoolManager.EnumServicesSubTypes.Order_Que)
        Master.DataManager.ClearPoolsByAccount(DataContainers.DataPoolManager.EnumServicesSubTypes.AccountPositions)


    End Sub

    ''' <summary>
    ''' Sends a close-all request for every key in the account positions pool.
    ''' </summary>
    Private Sub CloseAllOpenPositionsByAccount()

        For Each p In Master.DataManager(DataContainers.DataPoolManager.EnumServicesSubTypes.AccountPositions)
            Master.Applications.Order.CloseAllOpenPositions(p.Key)
        Next

    End Sub

#End Region

#Region " Save Load "

    ''' <summary>
    ''' Returns the backtest's run rows ordered by strategy index, then by day start.
    ''' </summary>
    Public Function Data_GetDailyBackTestRuns(ByVal b As BackTest) As DataTable


        Dim qry As String = String.Format("Select * FROM    BackTestRun WHERE        (BackTestGUID = '{0}')", SqlText(b.ItemGUID))
        qry &= "  Order By StrategyIndex, StartTimeOfDay "


        Return DirectCast(Me.GSExecuteSQL(qry), DataTable)
    End Function

    Public Function Data_GetAllDailyTrades(ByVal b As BackTest) As DataTable

        Dim qry As String = String.Format("Select * FROM    BackTestOrderList WHERE        (BackTestGUID = '{0}')", SqlText(b.ItemGUID))

        Return DirectCast(Me.GSExecuteSQL(qry), DataTable)
    End Function

    Public Function Data_GetDailyTrades(ByVal b As BackTestRun) As DataTable

        Dim qry As String = String.Format("Select * FROM    BackTestOrderList WHERE        (BackTestRunGUID = '{0}')", SqlText(b.ItemGUID))
        Return DirectCast(Me.GSExecuteSQL(qry), DataTable)
    End Function


    Public Function Data_GetTrdaingDetailedReport(ByVal b As BackTestRun) As DataSet

        Dim qry As String = String.Format("Select * FROM    BackTestOrderList WHERE        (BackTestRunGUID = '{0}')", SqlText(b.ItemGUID))

        Dim df As New DataSet
        df.Tables.Add(Me.GSExecuteSQL(qry))

        Return df
    End Function

    ''' <summary>
    ''' Deletes, across all backtests, the order rows whose BackTestRunGUID matches no existing run;
    ''' the inner join yields the runs that still exist and have order rows.
    ''' </summary>
    Private Sub ClearDailyData()

        Dim qry As String = Nothing

        qry += " DELETE FROM BackTestOrderList "
        qry += " WHERE        (NOT (BackTestRunGUID IN "
        qry += " (SELECT        BackTestRun.ItemGUID "
        qry += " FROM            BackTestOrderList AS BackTestOrderList_1 INNER JOIN "
        qry += " BackTestRun ON BackTestOrderList_1.BackTestRunGUID = BackTestRun.ItemGUID))) "

        Me.GSExecuteSQL(qry)
    End Sub

    ''' <summary>
    ''' Deletes the backtest's runs whose ClosedDay equals the integer value of the given close
    ''' style.
    ''' </summary>
    Private Sub _ClearDailyData(BT As BackTestRun, closing As BackTestRun.EnumClosedStyle)

        Dim qry As String = Nothing

        qry += " DELETE FROM BackTestRun "
        qry += String.Format(" WHERE     ( BackTestGUID = '{0}' ) ", SqlText(BT.BackTestGUID))
        qry += String.Format(" AND     ( ClosedDay = {0} ) ", CInt(closing))

        Me.GSExecuteSQL(qry)

    End Sub

    ''' <summary>
    ''' Applies the backtest's keep settings to its stored runs: down, flat and up days are deleted
    ''' unless kept, then the minimal requirement is applied.
    ''' </summary>
    Private Sub ClearAssociatedData()
        'If we dont keep up or down days remove those days from the database.

        If Not Me.CurrentBackTest.Keep_Down_Days Then
            _ClearDailyData(CurrentBackTestRun, BackTestRun.EnumClosedStyle.Down_Day)
        End If

        If Not Me.CurrentBackTest.Keep_Flat_Days Then
            _ClearDailyData(CurrentBackTestRun, BackTestRun.EnumClosedStyle.Flat)
        End If

        If Not CurrentBackTest.keep_Up_Days Then _
            _ClearDailyData(CurrentBackTestRun, BackTestRun.EnumClosedStyle.Up_Day)

        'Remove all back run data that does not follow minimal requirements

        Dim qry As String = Nothing
        Dim n As Integer

        ' Keep_All returns before any query runs; the other cases build a query naming the
        ' backtest as @BackTestGUID.
        Select Case CurrentBackTest.Minimal_Reqirement
            Case BackTest.EnumRunMinimalCriteria.Keep_All
                Exit Sub

            Case BackTest.EnumRunMinimalCriteria.Keep_All_With_Positive_Profit
                ' A run with a profit of exactly 0 is deleted as well.
                qry = "DELETE FROM BackTestRun WHERE (BackTestGUID = @BackTestGUID) AND (Profit <= 0)"

            Case Else
                ' Any other enum value is used as a count. A value of 10 keeps the backtest's ten
                ' BackTestRun rows with the highest Profit.
                n = CInt(CurrentBackTest.Minimal_Reqirement)
                qry = Nothing
                qry += " DELETE FROM BackTestRun "
                qry += " WHERE (BackTestGUID = @BackTestGUID) AND "
                qry += " (NOT "
                qry += " ( "
                qry += " ItemGUID IN "
                qry += String.Format(" (SELECT  TOP ({0})     ItemGUID ", n)
                qry += " FROM          BackTestRun "
                qry += " WHERE (BackTestGUID = @BackTestGUID) "
                qry += " ORDER BY Profit DESC "
                qry += " ) "
                qry += " ) "
                qry += " ) "
        End Select


        ' Runs through the parameterized overload, binding the current backtest's ItemGUID to
        ' @BackTestGUID.
        Me.GSExecuteSQL(qry, CurrentBackTest.ItemGUID)

    End Sub

    ''' <summary>
    ''' Runs SQL through the database application; callers cast the result to DataTable for a query.
    ''' </summary>
    Private Function GSExecuteSQL(ByVal SQL As String) As Object
        Return Master.Applications.Database.Execute(Me.DBName, SQL, Me.DBPassword)
    End Function

    ''' <summary>
    ''' Runs SQL that names its backtest as @BackTestGUID, passed as a parameter. As with the
    ''' overload above, a SELECT gives a DataTable and a failure gives Nothing.
    ''' </summary>
    Private Function GSExecuteSQL(ByVal SQL As String, ByVal BackTestGUID As String) As Object
        Try
            Using con As New SqlServerCe.SqlCeConnection(DBConnection_SQL_CE_Class.GetSQLConnectionString(Master.Applications.Database.GetDatabaseFullPath(Me.DBName), Me.DBPassword)), cmd As New SqlServerCe.SqlCeCommand(SQL, con)
                cmd.Parameters.AddWithValue("@BackTestGUID", BackTestGUID)
                con.Open()
                ' Leading spaces are trimmed before the SELECT check, so a query built with a
                ' leading space is still read into a DataTable; other statements return the
                ' affected row count. Using disposes the command and connection on either return.
                If Not SQL.Trim.StartsWith("SELECT", StringComparison.InvariantCultureIgnoreCase) Then Return cmd.ExecuteNonQuery()
                Dim dt As New DataTable
                dt.Load(cmd.ExecuteReader())
                Return dt
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Nothing stays Nothing; each single quote is doubled, so a'b becomes a''b.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return Nothing
        Return value.Replace("'", "''")
    End Function

    Private Function Folder_BackTests() As String
        Return Master.Applications.IO.GetApplicationPathFolder(AddInSystemInfoApplication.EnumSubDirectory.CREATE_IF_NOT_EXIST_BackTests)
    End Function

    ''' <summary>
    ''' Folder and file name are joined by plain concatenation, so the folder value has to end in a
    ''' path separator for the file to land inside it.
    ''' </summary>
    Private Function Filename_LastBackTestRun() As String
        Return Folder_BackTests() & "LastBackTest.ibt"
    End Function

    Private Sub SaveLastBackTestLoaded()

        Dim _LastBackSaved As String = Filename_LastBackTestRun()

        Try

            File.WriteAllText(_LastBackSaved, Me.CurrentBackTest.Save.ToString)

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Only the ItemGUID from the saved XML is used; the backtest is read again from the database
    ''' and nothing is loaded when that row no longer exists.
    ''' </summary>
    Public Sub LoadLastBackTestLoaded()
        Dim _LastBackSaved As String = Filename_LastBackTestRun()


        If File.Exists(_LastBackSaved) Then

            Dim xmltext = File.ReadAllText(_LastBackSaved)
            Dim BTid As New BackTest

            BTid.LoadFromXMLPart(xmltext)

            ' A Nothing result means no stored backtest has this GUID, which skips the load below.
            BTid = Me.GetBacktest(BTid.ItemGUID)

            If BTid IsNot Nothing Then
                LoadBackTest(BTid)
            End If
        End If


    End Sub

#End Region

#Region " Summary "

    ''' <summary>
    ''' Sum of the backtest's run profits. A missing table gives Nothing, which is 0 for Decimal; a
    ''' NULL sum fails the cast and also gives 0.
    ''' </summary>
    Public Function Summary_GetProfit(ByVal b As BackTest) As Decimal

        Dim qry As String = Nothing

        qry += " SELECT        SUM(Profit) AS Profit "
        qry += " FROM            BackTestRun "
        qry += String.Format(" WHERE        (BackTestGUID = '{0}') ", SqlText(b.ItemGUID))

        Dim dx As DataTable
        dx = CType(Me.GSExecuteSQL(qry), DataTable)

        ' Nothing returned from a Decimal or Integer function becomes 0 here and in the summary
        ' functions below.
        If dx Is Nothing Then Return Nothing

        Try
            Return CType(dx.Rows(0).Item(0), Decimal)

        Catch
            Return 0
        End Try


    End Function

    ''' <summary>
    ''' Counts the backtest's runs (days) with Profit above 0, or at or below 0; GetBackTestSummary
    ''' uses them as winning and losing days.
    ''' </summary>
    Public Function Summary_Get_Trades(ByVal b As BackTest, ByVal Profitalble As Boolean) As Integer

        Dim qry As String = Nothing

        qry = Nothing
        qry += " SELECT        COUNT(BackTestGUID) AS trades "
        qry += " FROM            BackTestRun "
        qry += String.Format(" WHERE        (BackTestGUID = '{0}') ", SqlText(b.ItemGUID))

        If Profitalble Then
            qry += " AND   (Profit > 0) "
        Else
            qry += " AND   (Profit <= 0) "
        End If

        Dim dx As DataTable
        dx = CType(Me.GSExecuteSQL(qry), DataTable)

        If dx Is Nothing Then Return Nothing


        Try
            Return CType(dx.Rows(0).Item(0), Integer)
        Catch
            Return 0
        End Try


    End Function

    ''' <summary>
    ''' Counts one run's order rows, matched by backtest, run GUID and strategy index, with the
    ''' entering/exiting filter from c.
    ''' </summary>
    Public Function Summary_EnteringExiting_Trades_Run(ByVal b As BackTestRun, ByVal c As EnumTradeselections) As Integer


        'Enter 1
        'Exit 0

        'Group by entering
        Dim qry As String = Nothing

        qry = Nothing
        qry += " SELECT        COUNT(EnteringTrade) AS trades "
        qry += " FROM            BackTestOrderList "
        qry += String.Format(" WHERE        (BackTestGUID = '{0}') ", SqlText(b.BackTestGUID))

        qry += String.Format(" AND (BackTestRunGUID = '{0}') ", SqlText(b.ItemGUID))
        ' The strategy index is part of the filter, so rows written under another strategy index
        ' for the same run are not counted.
        qry += String.Format(" AND (StrategyIndex = {0}) ", b.StrategyIndex)

        Select Case c
            Case EnumTradeselections.All
            Case EnumTradeselections.EnteringTrade
                qry += " AND (EnteringTrade = 1) "
            Case EnumTradeselections.ExitingTrade
                qry += " AND (EnteringTrade = 0) "
        End Select


        Dim dx As DataTable
        dx = CType(Me.GSExecuteSQL(qry), DataTable)

        If dx Is Nothing Then Return Nothing


        Try
            Return CType(dx.Rows(0).Item(0), Integer)

        Catch
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Sums filledQuantity over the run's order rows; SUM always returns one row, and a NULL sum
    ''' fails the cast inside the Try so 0 is returned.
    ''' </summary>
    Public Function Summary_EnteringExiting_SharesContracts_Run(ByVal b As BackTestRun, ByVal c As EnumTradeselections) As Integer


        'Enter 1
        'Exit 0

        'Group by entering
        Dim qry As String = Nothing

        qry = Nothing
        qry += " SELECT        SUM(filledQuantity) AS trades "
        qry += " FROM            BackTestOrderList "
        qry += String.Format(" WHERE        (BackTestGUID = '{0}') ", SqlText(b.BackTestGUID))

        qry += String.Format(" AND (BackTestRunGUID = '{0}') ", SqlText(b.ItemGUID))
        qry += String.Format(" AND (StrategyIndex = {0}) ", b.StrategyIndex)


        Select Case c
            Case EnumTradeselections.All
            Case EnumTradeselections.EnteringTrade
                qry += " AND (EnteringTrade = 1) "
            Case EnumTradeselections.ExitingTrade
                qry += " AND (EnteringTrade = 0) "
        End Select

        Try

            Dim dx As DataTable
            dx = CType(Me.GSExecuteSQL(qry), DataTable)

            ' A NULL sum over no matching rows makes the cast throw, which the Catch turns into 0.
            If dx IsNot Nothing AndAlso dx.Rows(0) IsNot Nothing Then
                Return CType(dx.Rows(0).Item(0), Integer)
            End If

        Catch
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Counts all order rows of the backtest across every run, with the entering/exiting filter
    ''' from c.
    ''' </summary>
    Public Function SummaryTradesPerBacktest(ByVal b As BackTest, ByVal c As EnumTradeselections) As Integer


        'Enter 1
        'Exit 0

        'Group by entering
        Dim qry As String = Nothing

        qry = Nothing
        qry = Nothing
        qry += " SELECT        COUNT(EnteringTrade) AS trades "
        qry += " FROM            BackTestOrderList "
        qry += String.Format(" WHERE        (BackTestGUID = '{0}') ", SqlText(b.ItemGUID))

        Select Case c
            Case EnumTradeselections.All
            Case EnumTradeselections.EnteringTrade
                qry += " AND (EnteringTrade = 1) "
            Case EnumTradeselections.ExitingTrade
                qry += " AND (EnteringTrade = 0) "
        End Select


        Dim dx As DataTable
        dx = CType(Me.GSExecuteSQL(qry), DataTable)

        If dx Is Nothing Then Return Nothing

        Try

            Return CType(dx.Rows(0).Item(0), Integer)


        Catch
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Sums filledQuantity over all order rows of the backtest, with the entering/exiting filter
    ''' from c.
    ''' </summary>
    Public Function SummarySharesContractsPerBacktest(ByVal b As BackTest, ByVal c As EnumTradeselections) As Integer


        'Enter 1
        'Exit 0

        'Group by entering
        Dim qry As String = Nothing

        qry = Nothing
        qry = Nothing
        qry += " SELECT        SUM(filledQuantity) AS trades "
        qry += " FROM            BackTestOrderList "
        qry += String.Format(" WHERE        (BackTestGUID = '{0}') ", SqlText(b.ItemGUID))

        Select Case c
            Case EnumTradeselections.All
            Case EnumTradeselections.EnteringTrade
                qry += " AND (EnteringTrade = 1) "
            Case EnumTradeselections.ExitingTrade
                qry += " AND (EnteringTrade = 0) "
        End Select


        Dim dx As DataTable
        dx = CType(Me.GSExecuteSQL(qry), DataTable)

        If dx Is Nothing Then Return Nothing

        Try

            Return CType(dx.Rows(0).Item(0), Integer)
        Catch
            Return 0
        End Try


    End Function

    ''' <summary>
    ''' Counts the backtest's order rows whose OrderPointType equals the given type's integer value.
    ''' </summary>
    Public Function SummarySellTargetsPerBacktest(ByVal b As BackTest, ByVal e As OrderBase.EnumOrderPointType) As Integer


        'Enter 1
        'Exit 0

        'Group by entering
        Dim qry As String = Nothing

        qry = Nothing
        qry = Nothing
        qry += " SELECT        COUNT(EnteringTrade) AS trades "
        qry += " FROM            BackTestOrderList "
        qry += String.Format(" WHERE        (BackTestGUID = '{0}') ", SqlText(b.ItemGUID))
        qry += String.Format(" AND (OrderPointType = {0}) ", CInt(e))


        Dim dx As DataTable
        dx = CType(Me.GSExecuteSQL(qry), DataTable)

        If dx Is Nothing Then Return Nothing

        Try

            Return CType(dx.Rows(0).Item(0), Integer)


        Catch
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Example: runs with profits 5 and -2 under strategy 0 (sum 3) and 4 under strategy 1 give
    ''' strategy 1. No runs make Rows(0) throw, and 0 is returned.
    ''' </summary>
    Public Function Summary_StrategyBest(b As BackTestRun) As Integer


        Dim qry As String = Nothing
        qry = Nothing
        qry = Nothing
        ' Returns the strategy index with the largest summed profit, taken over the backtest's
        ' BackTestRun rows.
        qry += " SELECT TOP(1) StrategyIndex, Sum(Profit) as Epr"
        qry += " FROM   BackTestRun "
        qry += " WHERE  (BackTestGUID = @BackTestGUID) "
        qry += " GROUP BY StrategyIndex "
        qry += " ORDER BY Epr DESC"

        Dim dx As DataTable
        dx = CType(Me.GSExecuteSQL(qry, b.BackTestGUID), DataTable)


        If dx Is Nothing Then Return Nothing

        Try

            Return CInt(dx.Rows(0).Item(0))


        Catch
            Return 0
        End Try


    End Function

    Public Function SummaryStrategyProfitPerBackTest(ByVal b As BackTest) As Decimal

        Dim qry As String = Nothing

        qry = Nothing
        qry = Nothing
        qry += " SELECT        Sum(Profit)"
        qry += " FROM            BackTestRun "
        qry += String.Format(" WHERE        (BackTestGUID = '{0}') ", SqlText(b.ItemGUID))

        Dim dx As DataTable
        dx = CType(Me.GSExecuteSQL(qry), DataTable)

        If dx Is Nothing Then Return Nothing

        Try

            Return CType(dx.Rows(0).Item(0), Decimal)


        Catch
            Return 0
        End Try


    End Function

    ''' <summary>
    ''' Counts order rows of the given point type for the run's backtest and strategy on the run's
    ''' calendar day; the run GUID is not part of the filter.
    ''' </summary>
    Public Function Summary_SellTargets(ByVal b As BackTestRun, ByVal e As OrderBase.EnumOrderPointType) As Integer


        'Enter 1
        'Exit 0

        'Group by entering
        Dim qry As String = Nothing

        qry = Nothing
        qry = Nothing
        qry += " SELECT        COUNT(EnteringTrade) AS trades "
        qry += " FROM            BackTestOrderList "
        qry += String.Format(" WHERE        (BackTestGUID = '{0}') ", SqlText(b.BackTestGUID))
        qry += String.Format(" AND (OrderPointType = {0}) ", CInt(e))
        qry += String.Format(" AND (StrategyIndex = {0}) ", b.StrategyIndex)
        ' Both sides are converted with style 101 (mm/dd/yyyy), so only the date part is compared;
        ' the right side parses ToShortDateString output with CONVERT(DATETIME, ...).
        qry += String.Format(" AND   CONVERT(nvarchar(12),orderExecutedTime,101) =  CONVERT(nvarchar(12), CONVERT(DATETIME, '{0}'),101)", SqlText(b.StartTimeOfDay.ToShortDateString))


        Dim dx As DataTable
        dx = CType(Me.GSExecuteSQL(qry), DataTable)

        If dx Is Nothing Then Return Nothing

        Try

            Return CType(dx.Rows(0).Item(0), Integer)


        Catch
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Fees are computed from the order-row count and filled quantity of the whole backtest, not of
    ''' run r; only the best strategy uses r.
    ''' </summary>
    Public Function GetBackSummaryInfo(b As BackTest, r As BackTestRun) As BackTestSummaryInfo
        Dim e As New BackTestSummaryInfo

        Dim t, s As Integer

        With e
            .Symbol = b.Order.symbol
            .CurentDate = r.StartTimeOfDay
            .Starting = b.StartPoint
            .Ending = b.EndPoint
        End With

        t = SummaryTradesPerBacktest(b, EnumTradeselections.All)

        s = SummarySharesContractsPerBacktest(b, EnumTradeselections.All)

        e.Strategy_Profit = SummaryStrategyProfitPerBackTest(b)
        ' GetTotalFees receives the number of trades and the number of shares or contracts.
        e.Strategy_Fees = CDbl(b.GetTotalFees(t, s))
        e.Best_Strategy = Summary_StrategyBest(r)

        Return e
    End Function

    ''' <summary>
    ''' Builds one run's summary from its stored order rows; fees come from the entering plus
    ''' exiting trade count and the total quantity.
    ''' </summary>
    Public Function GetBackRunSummary(b As BackTest, r As BackTestRun) As BackTestRunSummary
        Dim e As New BackTestRunSummary

        With e
            .StartTimeOfDay = r.StartTimeOfDay
            .Trades = r.OrdersAssociated
            .Profit = CDbl(r.Profit)
            .Strategy = r.StrategyIndex
            .Entering_Trades = Summary_EnteringExiting_Trades_Run(r, EnumTradeselections.EnteringTrade)
            .Exiting_Trades = Summary_EnteringExiting_Trades_Run(r, EnumTradeselections.ExitingTrade)
            .Quantity = Summary_EnteringExiting_SharesContracts_Run(r, EnumTradeselections.All)
            .Fees = CDbl(b.GetTotalFees(.Entering_Trades + .Exiting_Trades, .Quantity))
            ' Net is profit minus fees: a profit of 120 with fees of 7.5 gives 112.5.
            .Net = e.Profit - e.Fees
            .Targets_Hit = Summary_SellTargets(r, OrderBase.EnumOrderPointType.TargetProfit)
            .Stopped_Out = Summary_SellTargets(r, OrderBase.EnumOrderPointType.StopLoss)
            .Wins = CInt(r.Wins)
            .Losses = CInt(r.Losses)

        End With


        'summary stats

        Return e
    End Function

    ''' <summary>
    ''' Combines whole-backtest figures: summed profit, winning and losing days, entering and
    ''' exiting trades, targets hit and stops.
    ''' </summary>
    Public Function GetBackTestSummary(b As BackTest) As BackTestSummary
        Dim e As New BackTestSummary

        With e

            .Profit = Me.Summary_GetProfit(b)
            .Winning_Days = Me.Summary_Get_Trades(b, True)
            .Losing_Days = Me.Summary_Get_Trades(b, False)

            .Entering_Trades = SummaryTradesPerBacktest(b, EnumTradeselections.EnteringTrade)
            .Exiting_Trades = Me.SummaryTradesPerBacktest(b, EnumTradeselections.ExitingTrade)
            .Targets_Hit = SummarySellTargetsPerBacktest(b, OrderBase.EnumOrderPointType.TargetProfit)
            .Stopped_Out = SummarySellTargetsPerBacktest(b, OrderBase.EnumOrderPointType.StopLoss)
        End With

        'summary stats

        Return e
    End Function

#End Region

#Region " Optimization "
    ''' <summary>
    ''' True when the property lacks OptimizationDenied (inherited attributes included), the owning
    ''' object implements ISupportOptimizations and the property is not a String.
    ''' </summary>
    Public Shared Function CanOptimize(ByVal p As System.Reflection.PropertyInfo, ByVal o As Object) As Boolean
        Return Not Attribute.IsDefined(p, GetType(OptimizationDenied), True) AndAlso TypeOf o Is ISupportOptimizations AndAlso Not p.PropertyType = GetType(String)
    End Function

    Private Sub ApplyOptimizationLoopStateToOrder()
        ApplyOptimizationLoopStateToOrder(Me.CurrentBackTest.Order, Me.CurrentBackTest.Optimizations)
    End Sub

    ''' <summary>
    ''' Walks the order tree in the same order as LoadOptimizations: cancel, leg and price
    ''' conditions, then each child order recursively.
    ''' </summary>
    Friend Sub ApplyOptimizationLoopStateToOrder(o As Order, co As Global.A.OptimizationManager)

        If o.HasCancelConditions Then
            ApplyOptimizationLoopStateToMarketCondition(o.CancelConditions, co)
        End If

        If o.HasLegConditions Then
            ApplyOptimizationLoopStateToMarketCondition(o.Conditions, co)
        End If

        If o.HasPriceConditions Then
            ApplyOptimizationLoopStateToMarketCondition(o.PriceConditions, co)
        End If

        ' ToList copies the child orders before ForEach recurses into them.
        o.Orders.ToList.ForEach(Sub(p) ApplyOptimizationLoopStateToOrder(p, co))

    End Sub

    Private Sub ApplyOptimizationLoopStateToMarketCondition(A As ObservableCollection(Of MarketCondition), co As Global.A.OptimizationManager)

        For Each c As MarketCondition In A
            ApplyOptimizationLoopStateToStrategy(c, co)
        Next

    End Sub

    ''' <summary>
    ''' For an enabled condition, each optimized input property is looked up in the manager by item
    ''' GUID and property name and set to the setting's current value when that value is valid;
    ''' child conditions are then handled the same way.
    ''' </summary>
    Friend Sub ApplyOptimizationLoopStateToStrategy(m As MarketCondition, co As Global.A.OptimizationManager)

        Dim s As OptimizationSetting
        Dim rt As OptimizationSettingResult

        If m IsNot Nothing Then

            If m.IsEnabled Then

                If m.Input IsNot Nothing Then
                    If m.Input.OptimizationsExist Then

                        s = Nothing
                        rt = Nothing
                        For Each p In m.Input.Optimizations

                            ' A setting absent from the manager leaves the input property
                            ' unchanged.
                            s = co.GetSetting(p.Value.ItemGUID, p.Value.PropertyName)

                            If s IsNot Nothing Then

                                rt = s.GetCurrentValue()

                                If rt.IsValid Then
                                    m.Input.SetPropertyByName(m.Input, p.Value.PropertyName, rt.Value)
                                End If

                            End If

                        Next

                    End If

                End If

                ' Child conditions of a disabled condition are never visited, matching
                ' LoadOptimizations, which also skips disabled branches.
                m.Items.ToList.ForEach(Sub(c) ApplyOptimizationLoopStateToStrategy(c, co))

            End If

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the optimization manager from a copy of the backtest's order when optimizations are
    ''' enabled, records the loop state and then initializes the manager; with optimizations off the
    ''' manager stays empty.
    ''' </summary>
    Private Sub LoadOptimizationsForCurrentBackTest()

        Me.CurrentBackTest.Optimizations.Clear()

        If Me.CurrentBackTest.OptimizationsEnabled Then
            LoadOptimizations(DirectCast(Me.CurrentBackTest.Order.Copy, Order), Me.CurrentBackTest.Optimizations)
        End If

        ' The loop state is read before Initialize is called on the manager.
        Me.CurrentBackTest.CurrentLoopState = Me.CurrentBackTest.Optimizations.GetCurrentLoopState()
        Me.CurrentBackTest.Optimizations.Initialize()

    End Sub

    ''' <summary>
    ''' Registers every optimization setting found in the order tree, visiting the same conditions
    ''' that ApplyOptimizationLoopStateToOrder later updates.
    ''' </summary>
    Friend Sub LoadOptimizations(o As Order, co As Global.A.OptimizationManager)

        If o.HasCancelConditions Then
            LoadOptimizations(o.CancelConditions, co)
        End If

        If o.HasLegConditions Then
            LoadOptimizations(o.Conditions, co)
        End If

        If o.HasPriceConditions Then
            LoadOptimizations(o.PriceConditions, co)
        End If

        o.Orders.ToList.ForEach(Sub(p) LoadOptimizations(p, co))

    End Sub


    Private Sub LoadOptimizations(A As ObservableCollection(Of MarketCondition), co As Global.A.OptimizationManager)

        For Each c As MarketCondition In A
            LoadOptimizations(c, co)
        Next

    End Sub

    Private Sub LoadOptimizations(m As MarketCondition, co As Global.A.OptimizationManager)

        If m.IsEnabled Then
            If m.Input IsNot Nothing Then
                If m.Input.OptimizationsExist Then
                    For Each p In m.Input.Optimizations
                        co.Add(p.Value)
                    Next
                End If
            End If

            m.Items.ToList.ForEach(Sub(c) LoadOptimizations(c, co))
        End If
    End Sub

#End Region

#Region " Load Backtest Into Runing order "

    Public Sub LoadLastRanOrder(ByVal StrategyIndex As Integer, ByVal LoopState As String)
        RaiseEvent OnLoadLastRanOrder(Me.CurrentBackTest.OrderLastRan, StrategyIndex, LoopState)
    End Sub

#End Region

#Region " Import/Export "

    'IO
    Public Sub Export()
        Master.Applications.IO.Export(Me.CurrentBackTest)
    End Sub

    ''' <summary>
    ''' Imports a backtest through the IO application, gives it a new GUID, saves it and then loads
    ''' it from the database.
    ''' </summary>
    Public Sub Import()

        Dim b As New BackTest
        If Master.Applications.IO.Import(b) = True Then
            ' A new GUID keeps an imported backtest from replacing a stored row with the same
            ' ItemGUID.
            b.ReIssueGUID()
            Master.Applications.Database.SaveObject(Me.DBName, b, Me.DBPassword)
            LoadBackTest(b)
        End If


    End Sub

#End Region

    Private Sub UpdateStatus() Handles _CurrentBackTest.OnUpdateStatus
        RaiseEvent OnUpdateStatus()
    End Sub


    ''' <summary>
    ''' Stores the run's highest price, lowest price and last entry price under execution time d; a
    ''' later exit at the same time replaces the earlier entry.
    ''' </summary>
    Private Sub UpdateDayHighLowPrices(d As DateTime)

        If Me.HighLowPrices.ContainsKey(d) Then Me.HighLowPrices.Remove(d)

        Me.HighLowPrices.Add(d, New Single() {CSng(Me.CurrentBackTestRun.HighestPrice), CSng(Me.CurrentBackTestRun.LowestPrice), Convert.ToSingle(Me.CurrentBackTestRun.LastEntryPrice)})

    End Sub


    ''' <summary>
    ''' Reads a SQL text file, replaces its placeholder forms with the escaped backtest GUID and
    ''' runs it; any exception yields an empty DataTable.
    ''' </summary>
    Public Function GetReport(b As BackTestRunReportReference) As DataTable

        Try
            Dim c = File.ReadAllText(b.File.FullName)
            c = c.Replace("{BackTestGUID}", SqlText(CStr(b.BacktestItemGUID)))
            c = c.Replace("{0}", SqlText(CStr(b.BacktestItemGUID)))
            ' A fixed GUID text in the file is replaced in the same way as the two placeholders
            ' above.
            c = c.Replace("999012f6-7e97-4829-8173-6b42d45406c8", SqlText(CStr(b.BacktestItemGUID)))

            Return Me.GSExecuteSQL(c)
        Catch

        End Try

        Return New DataTable

    End Function

    ''' <summary>
    ''' Clears the simulated master's charts and removes RealMaster's backtest-route charts.
    ''' </summary>
    Private Sub ClearHistoricals()

        Me.Master.Applications.Data.RemoveAllCharts()

        Dim OrdersFromMaster = Me.RealMaster.DataManager.PoolOfCharts.Items

        ' ToList copies the matches first, so removing from OrdersFromMaster does not change the
        ' sequence being enumerated.
        OrdersFromMaster.Where(Function(x As HistoricalDataPointChain) x IsNot Nothing AndAlso x.DataSourceRoute = AddInDataApplication.EnumDataSourceRoute.HistoricalBackTest).ToList.ForEach(Sub(X As HistoricalDataPointChain) OrdersFromMaster.Remove(X))
    End Sub

    ''' <summary>
    ''' True when the practice account holds no positions; InitializeDataPools and the end-of-day
    ''' save both depend on it.
    ''' </summary>
    Private Function OkayToSaveData() As Boolean
        Return Master.DataManager.PoolOfAccountPositions(Order.GetPracticeAccountIDShared).Items.Count = 0
    End Function

    ''' <summary>
    ''' For each chart of the quote whose interval boundary falls on time t, copies the last real
    ''' bar before t onto the simulated bar with the same date; a simulated chart without that bar
    ''' is left unchanged.
    ''' </summary>
    Private Sub AddHistoricalToList(dt As HistoricalDataPointChain, t As DateTime, q As Quote)

        Dim Charts = Master.Applications.Data.GetAllChartDataByQuote(q)
        Dim Target As HistoricalDataPoint
        Dim LastPoint As HistoricalDataPoint

        For Each chart In Charts

            If IsOnInterval(chart.BarInterval, t) Then

                dt = GetChartData(q, True, chart.BarInterval)

                If dt IsNot Nothing Then

                    ' The bar strictly before t is taken, since the bar at t has not closed yet.
                    LastPoint = dt.Data.LastOrDefault(Function(u) u.Date < t)

                    If LastPoint IsNot Nothing Then

                        ' The dt parameter was reassigned above to the real chart, so the bar is
                        ' copied from RealMaster's data into the simulated chart.
                        Target = chart.Data.FirstOrDefault(Function(o) o.Date = LastPoint.Date)

                        If Target IsNot Nothing Then
                            Target.CopyFrom(LastPoint)
                        End If

                    End If

                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Divides the minutes since midnight by the interval's length in minutes and checks that the
    ''' result is whole. 10:15 is 615 minutes: a 5-minute interval gives 123 (True), a 10-minute
    ''' interval gives 61.5 (False).
    ''' </summary>
    Private Function IsOnInterval(i As HistQuoteDataBaseRequest.EnumBarInterval, t As DateTime) As Boolean
        Dim a As Double = t.TimeOfDay.TotalMinutes / Convert.ToDouble(HistoricalDataPointChain.IntervalToMinutes(i))
        Return CInt(a) = a
    End Function

#End Region


End Class

End Namespace
