Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Core
Imports Xunit

' A back-test as BackTestApplication runs it, its database (SQL CE, run on SQLite) in a temporary folder,
' on two masters joined as BT_Workspace joins them: the simulated master routed to Simulation, its
' back-test's RealMaster the program's.
Public Class BackTestRunTests
    Implements IDisposable

    ''' <summary>
    ''' A GUID-named folder per test instance keeps each test's database files apart, and Dispose
    ''' deletes it with everything it holds.
    ''' </summary>
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString()) & IO.Path.DirectorySeparatorChar
    ''' <summary>
    ''' It is Friend so the back-test time and upgrade tests can drive the same application through
    ''' a BackTestRunTests instance.
    ''' </summary>
    Friend ReadOnly bt As BackTestApplication

    Public Sub New()
        IO.Directory.CreateDirectory(folder)
        Dim m = NewMaster()
        m.DataSourceContext.Route = AddInDataApplication.EnumDataSourceRoute.Simulation
        ' _DB_Folder is private, so it is set by reflection before Initialize; if the field is
        ' renamed, GetField returns Nothing and this line throws.
        GetType(DatabaseApplication).GetField("_DB_Folder", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(m.Applications.Database, folder)
        bt = m.Applications.BackTest
        bt.RealMaster = NewMaster()
        bt.CurrentBackTest.StartPoint = New Date(2024, 3, 14)
        bt.CurrentBackTest.EndPoint = New Date(2024, 3, 15)
        bt.CurrentBackTest.Broker_Fees = BackTest.EnumBrokerFeesApplied.Do_Not_Apply
        ' Initialize runs last, after the dates, fees and database folder are in place.
        bt.Initialize()
    End Sub

    ''' <summary>
    ''' Calls a private parameterless instance method by name; a wrong name makes GetMethod return
    ''' Nothing, and Invoke then throws.
    ''' </summary>
    Friend Sub RunPrivate(name As String)
        GetType(BackTestApplication).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(bt, Nothing)
    End Sub

    <Fact>
    Public Sub ATestWithOptimisationsLoadsThemFromItsOrder()
        Dim input As New InputBase
        input.Optimizations.Add("Addin_Weighting", New OptimizationSetting With {.PropertyName = "Addin_Weighting", .Enabled = True, .SelectedValues = New List(Of Decimal) From {1D, 2.5D}})
        bt.CurrentBackTest.Order.Conditions.Add(New MarketCondition With {.Input = input})
        RunPrivate("InitializeCurrentBackTest")
        ' Two selected values for the one enabled setting make two experiments.
        Assert.Equal(2D, bt.CurrentBackTest.Optimizations.TotalExperiments)
    End Sub

    <Fact>
    Public Sub ARunWithoutFeesAfterOneWithCustomFeesChargesNoExitCostPerLot()
        bt.CurrentBackTest.Broker_Fees = BackTest.EnumBrokerFeesApplied.Custom_Fees
        bt.CurrentBackTest.Exit_Fee_Per_Share_Lots = 0.5F
        ' The first initialization charges 0.5 per lot on exit; the second, with fees off, must
        ' bring the cost back to 0 rather than keep it.
        RunPrivate("InitializeCurrentBackTest")
        bt.CurrentBackTest.Broker_Fees = BackTest.EnumBrokerFeesApplied.Do_Not_Apply
        RunPrivate("InitializeCurrentBackTest")
        Assert.Equal(0D, bt.CurrentBackTest.ExitCostPerShareLot)
    End Sub

    <Fact>
    Public Sub ADaysTradesAreStoredAndReadBackByTheRunsSummaries()
        Dim acct = OrderBase.GetPracticeAccountIDShared(), sold = New Date(2024, 3, 14, 10, 15, 0)
        RunPrivate("InitializeDataPools")
        ' A buy at 10, thirty minutes before the sale at 10.5 on the run's first day; only the
        ' sale carries an orderType, which the store must keep.
        For Each o In {New OrderList With {.orderAction = OrderBase.enumOrderAction.Buy, .executedPrice = 10D, .orderExecutedTime = sold.AddMinutes(-30), .OrderPointType = OrderBase.EnumOrderPointType.Entry},
                       New OrderList With {.orderAction = OrderBase.enumOrderAction.Sell, .executedPrice = 10.5D, .orderExecutedTime = sold, .OrderPointType = OrderBase.EnumOrderPointType.TargetProfit, .orderType = OrderBase.EnumOrderType.Stock}}
            o.accountID = acct : o.symbol = "MSFT" : o.orderedQuantity = 100 : o.filledQuantity = 100 : o.orderStatus = OrderBase.EnumOrderStatus.Executed
            bt.Master.DataManager.PoolOfOrderList(acct).Items.Add(o)
        Next
        RunPrivate("PopulateDailyTradeInformation")

        Dim run = bt.CurrentBackTestRun
        ' Single on the non-entering rows fails unless exactly the sale was stored as an exiting
        ' trade.
        Dim sale = bt.Data_GetDailyTrades(run).Rows.Cast(Of System.Data.DataRow).Select(Function(r) New BackTestOrderList(r)).Single(Function(t) Not t.EnteringTrade)
        Assert.Equal("MSFT", sale.symbol)
        Assert.Equal(100D, sale.filledQuantity)
        Assert.Equal(10.5D, sale.executedPrice)
        Assert.Equal(sold, sale.orderExecutedTime)
        Assert.Equal(OrderBase.enumOrderAction.Sell, sale.orderAction)
        Assert.Equal(OrderBase.EnumOrderType.Stock, sale.orderType)
        Assert.Equal("MSFT", bt.GetBackTestSymbol(run))
        ' 100 shares entering plus 100 exiting gives 200.
        Assert.Equal(200, bt.Summary_EnteringExiting_SharesContracts_Run(run, BackTestApplication.EnumTradeselections.All))
        Assert.Equal(1, bt.Summary_SellTargets(run, OrderBase.EnumOrderPointType.TargetProfit))
        Assert.Equal(0, bt.Summary_SellTargets(run, OrderBase.EnumOrderPointType.StopLoss))
    End Sub

    <Fact>
    Public Sub KeepingOnlyProfitableRunsLeavesAnotherBacktestsRuns()
        Dim other As New BackTest
        For Each test In {other, bt.CurrentBackTest}
            bt.Master.Applications.Database.SaveObject("garleDor_BackTest", New BackTestRun With {.BackTestGUID = test.ItemGUID, .Profit = -5D}, Nothing)
        Next
        bt.CurrentBackTest.Minimal_Reqirement = BackTest.EnumRunMinimalCriteria.Keep_All_With_Positive_Profit
        ' With only positive profit kept, the current backtest's losing run is removed, while the
        ' other's, matched by a different BackTestGUID, stays.
        RunPrivate("ClearAssociatedData")
        Assert.Equal(0, bt.Data_GetDailyBackTestRuns(bt.CurrentBackTest).Rows.Count)
        Assert.Equal(1, bt.Data_GetDailyBackTestRuns(other).Rows.Count)
    End Sub

    <Fact>
    Public Sub TheBestStrategyIsTheBestOfTheRunsOwnBacktest()
        Dim other As New BackTest
        For Each r In {New BackTestRun With {.BackTestGUID = other.ItemGUID, .StrategyIndex = 2, .Profit = 100D}, New BackTestRun With {.BackTestGUID = bt.CurrentBackTest.ItemGUID, .StrategyIndex = 1, .Profit = 10D}, New BackTestRun With {.BackTestGUID = bt.CurrentBackTest.ItemGUID, .StrategyIndex = 3, .Profit = 5D}}
            bt.Master.Applications.Database.SaveObject("garleDor_BackTest", r, Nothing)
        Next
        ' The other backtest's strategy 2 earns the most at 100, but among runs with the current
        ' GUID, strategy 1 at 10 beats strategy 3 at 5.
        Assert.Equal(1, bt.Summary_StrategyBest(New BackTestRun With {.BackTestGUID = bt.CurrentBackTest.ItemGUID}))
    End Sub

    ' A new backtest takes the path a load takes (a load ends by saving into the broker's folder, and
    ' no broker runs here).
    <Fact>
    Public Sub ANewBacktestAskedForDuringARunReplacesTheCurrentOneOnlyOnceTheRunHasStopped()
        Dim first = bt.CurrentBackTest.ItemGUID
        Dim running As New Threading.ManualResetEvent(False), go As New Threading.ManualResetEvent(False), created As New Threading.ManualResetEvent(False)
        ' The handler signals that the run reached this point, then holds the worker thread there
        ' until go is set, so CreateNewBackTest below is asked for while the run is still going.
        AddHandler bt.OnInitializeCurrentBackTestComplete, Sub()
                                                               running.Set()
                                                               go.WaitOne()
                                                           End Sub
        AddHandler bt.OnInitializeCurrentBackTest, Sub() created.Set()
        ' Started as RunTest starts it (RunTest itself shows WPF messages).
        Dim worker = CType(GetType(BackTestApplication).GetProperty("BacktestThread", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(bt), ComponentModel.BackgroundWorker)
        worker.WorkerSupportsCancellation = True : worker.WorkerReportsProgress = True
        worker.RunWorkerAsync(New BackTestApplication() {bt})
        running.WaitOne()
        bt.CreateNewBackTest()
        Dim duringRun = bt.CurrentBackTest.ItemGUID
        go.Set()
        Assert.True(created.WaitOne(10000))
        ' During the run the current backtest kept its GUID; once the run is released and created
        ' is signalled, within 10 seconds, it has a new one.
        Assert.Equal(first, duringRun)
        Assert.NotEqual(first, bt.CurrentBackTest.ItemGUID)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit calls Dispose after each fact, and the recursive delete removes the database files
        ' the test wrote.
        IO.Directory.Delete(folder, True)
    End Sub
End Class
