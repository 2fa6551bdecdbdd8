Imports garleDor.Abstracts
Imports Xunit

' A back-test day on BackTestRunTests' masters (joined as BT_Workspace joins them): the day's first
' tick queues the test's order, a bracket as the price tower marks it (an Entry leg with its Target
' under it), and each tick's order passes (ProcessDailyOrders) fill it at the back-test's clock.
Public Class BackTestTimeAndTargetsTests
    ' Runs the day's ticks with the quote at bid 10 / ask 10.1; from tick riseAt on, bid 10.75 / ask 11.
    Private Shared Function RunADay(day As BackTestRunTests, entryLimit As Decimal, targetLimit As Decimal, ticks As Integer, riseAt As Integer) As List(Of Date)
        Dim bt = day.bt
        Dim entry As New Order("MSFT") With {.orderAction = OrderBase.enumOrderAction.Buy, .priceType = OrderBase.EnumPriceType.Limit, .limitPrice = entryLimit, .OriginalLegPrice = entryLimit, .orderedQuantity = 100, .OrderPointType = OrderBase.EnumOrderPointType.Entry}
        entry.Add(New Order("MSFT") With {.orderAction = OrderBase.enumOrderAction.Sell, .priceType = OrderBase.EnumPriceType.Limit, .limitPrice = targetLimit, .OriginalLegPrice = targetLimit, .orderedQuantity = 100, .OrderPointType = OrderBase.EnumOrderPointType.Target})
        bt.CurrentBackTest.Order = New Order("MSFT") With {.accountID = OrderBase.GetPracticeAccountIDShared(), .orderType = OrderBase.EnumOrderType.Template, .orderedQuantity = 100}
        bt.CurrentBackTest.Order.Add(entry)
        Dim fills As New List(Of Date)
        AddHandler bt.Master.Applications.Order.OnOrderExecuted, Sub(o) fills.Add(o.orderExecutedTime)

        day.RunPrivate("InitializeCurrentBackTest")
        Dim q = bt.Master.DataManager.GetQuoteOrAdd(bt.CurrentBackTest.Order.Quote)
        q.bid = 10D : q.ask = 10.1D : q.lastTrade = 10.05D : q.IsDataReady = True
        day.RunPrivate("InitializeDataPools")
        bt.CurrentBackTest.Order.ProcessPreOrderTask()
        bt.Master.Applications.Order.AddToQue(bt.CurrentBackTest.Order.Copy)
        For tick = 1 To ticks
            If tick = riseAt Then q.bid = 10.75D : q.ask = 11D : q.lastTrade = 10.75D
            day.RunPrivate("ProcessDailyOrders")
            bt.CurrentBackTest.IncrementTime()
        Next
        day.RunPrivate("PopulateDailyTradeInformation")
        Return fills
    End Function

    <Fact>
    Public Sub ADayRunStampsItsFillsWithTheDaysTimeAndCountsATowerTargetAsHit()
        Using day As New BackTestRunTests
            Dim fills = RunADay(day, 10.2D, 9.9D, 3, 0)
            Assert.Equal({New Date(2024, 3, 14, 9, 30, 10), New Date(2024, 3, 14, 9, 30, 20)}, fills)
            Assert.Equal(1, day.bt.GetBackRunSummary(day.bt.CurrentBackTest, day.bt.CurrentBackTestRun).Targets_Hit)
        End Using
    End Sub

    ' The entry fills at the ask (10.1), the quote rises and the target fills at 10.75.
    <Fact>
    Public Sub ADayWhoseTargetFillsWithAGainRecordsTheGainAndAWin()
        Using day As New BackTestRunTests
            RunADay(day, 10.5D, 10.75D, 4, 3)
            Dim run = day.bt.CurrentBackTestRun
            Assert.Equal((10.75D - 10.1D) * 100, run.Profit)
            Assert.Equal(1D, run.Wins)
            Assert.Equal(0D, run.Losses)
        End Using
    End Sub

    <Fact>
    Public Sub AThirtyMinuteIntervalMovesTheClockByThirtyMinutes()
        Dim t As New BackTest With {.Simulated_Quote_Interval = BackTest.EnumSimulated_Quote_Interval.Interval__30_Min, .CurrentTime = New Date(2024, 3, 14, 9, 30, 0)}
        t.IncrementTime()
        Assert.Equal(New Date(2024, 3, 14, 10, 0, 0), t.CurrentTime)
    End Sub
End Class
