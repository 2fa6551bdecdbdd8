Imports garleDor.Abstracts
Imports Xunit

' A back-test day on BackTestRunTests' masters (joined as BT_Workspace joins them): the day's first
' tick queues the test's order, a bracket as the price tower marks it (an Entry leg with its Target
' under it), and each tick's order passes (ProcessDailyOrders) fill it at the back-test's clock.
Public Class BackTestTimeAndTargetsTests
    <Fact>
    Public Sub ADayRunStampsItsFillsWithTheDaysTimeAndCountsATowerTargetAsHit()
        Using day As New BackTestRunTests
            Dim bt = day.bt
            Dim entry As New Order("MSFT") With {.orderAction = OrderBase.enumOrderAction.Buy, .priceType = OrderBase.EnumPriceType.Limit, .limitPrice = 10.2D, .OriginalLegPrice = 10.2D, .orderedQuantity = 100, .OrderPointType = OrderBase.EnumOrderPointType.Entry}
            entry.Add(New Order("MSFT") With {.orderAction = OrderBase.enumOrderAction.Sell, .priceType = OrderBase.EnumPriceType.Limit, .limitPrice = 9.9D, .OriginalLegPrice = 9.9D, .orderedQuantity = 100, .OrderPointType = OrderBase.EnumOrderPointType.Target})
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
            For tick = 1 To 3
                day.RunPrivate("ProcessDailyOrders")
                bt.CurrentBackTest.IncrementTime()
            Next
            day.RunPrivate("PopulateDailyTradeInformation")

            Assert.Equal({New Date(2024, 3, 14, 9, 30, 10), New Date(2024, 3, 14, 9, 30, 20)}, fills)
            Assert.Equal(1, bt.GetBackRunSummary(bt.CurrentBackTest, bt.CurrentBackTestRun).Targets_Hit)
        End Using
    End Sub
End Class
