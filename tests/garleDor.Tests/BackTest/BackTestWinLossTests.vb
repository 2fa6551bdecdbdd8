Imports garleDor.Abstracts
Imports Xunit

' A back-test day on BackTestRunTests' masters: the entry fills, the quote rises, and the target
' fills above the entry at the back-test's clock; the run counts that gain as its profit and a win.
Public Class BackTestWinLossTests
    <Fact>
    Public Sub ADayWhoseTargetFillsWithAGainRecordsTheGainAndAWin()
        Using day As New BackTestRunTests
            Dim bt = day.bt
            Dim entry As New Order("MSFT") With {.orderAction = OrderBase.enumOrderAction.Buy, .priceType = OrderBase.EnumPriceType.Limit, .limitPrice = 10.5D, .OriginalLegPrice = 10.5D, .orderedQuantity = 100, .OrderPointType = OrderBase.EnumOrderPointType.Entry}
            entry.Add(New Order("MSFT") With {.orderAction = OrderBase.enumOrderAction.Sell, .priceType = OrderBase.EnumPriceType.Limit, .limitPrice = 10.75D, .OriginalLegPrice = 10.75D, .orderedQuantity = 100, .OrderPointType = OrderBase.EnumOrderPointType.Target})
            bt.CurrentBackTest.Order = New Order("MSFT") With {.accountID = OrderBase.GetPracticeAccountIDShared(), .orderType = OrderBase.EnumOrderType.Template, .orderedQuantity = 100}
            bt.CurrentBackTest.Order.Add(entry)

            day.RunPrivate("InitializeCurrentBackTest")
            Dim q = bt.Master.DataManager.GetQuoteOrAdd(bt.CurrentBackTest.Order.Quote)
            q.bid = 10D : q.ask = 10.25D : q.lastTrade = 10D : q.IsDataReady = True
            day.RunPrivate("InitializeDataPools")
            bt.CurrentBackTest.Order.ProcessPreOrderTask()
            bt.Master.Applications.Order.AddToQue(bt.CurrentBackTest.Order.Copy)
            For tick = 1 To 4
                If tick = 3 Then q.bid = 10.75D : q.ask = 11D : q.lastTrade = 10.75D
                day.RunPrivate("ProcessDailyOrders")
                bt.CurrentBackTest.IncrementTime()
            Next
            day.RunPrivate("PopulateDailyTradeInformation")

            Dim run = bt.CurrentBackTestRun
            Assert.Equal((10.75D - 10.25D) * 100, run.Profit)
            Assert.Equal(1D, run.Wins)
            Assert.Equal(0D, run.Losses)
        End Using
    End Sub
End Class
