Imports garleDor.Abstracts
Imports garleDor.Core
Imports Xunit

' A robot's bracket order (entry leg with its exit under it, as the price tower builds it) on the
' practice account, the symbol given by the robot's group: the queue sends the entry, the practice
' pass fills it and reports it (ProcessOrder -> ProcessOrderResponse -> the root in the queue ->
' Robot.ProcessOrderResponse), and the root sends the exit. PlaceOrder names a WPF message box, so
' the test queues the order as PlaceRobotTrade hands it on (robot GUID, SyncIDInfo).
Public Class RobotPracticeFillTests
    <Fact>
    Public Sub ARobotHearsOfItsPracticeFillAndItsExitGoesOut()
        Dim m = NewMaster()
        Dim robots As New RobotApplication(m, IOApplication.EnumDataStore.NoneSet)
        GetType(Applications).GetField("_Robot", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(m.Applications, robots)
        Dim root As New RobotGroupRoot, g As New RobotGroup, r As New Robot("Buyer")
        root.Add(g)
        g.Add(r)
        robots.RobotRoot = root
        g.SettingsGroup.Symbol = "MSFT"
        Dim acct = OrderBase.GetPracticeAccountIDShared()
        Dim entry As New Order With {.orderAction = OrderBase.enumOrderAction.Buy, .priceType = OrderBase.EnumPriceType.Limit, .limitPrice = 10.2D, .OriginalLegPrice = 10.2D, .orderedQuantity = 100}
        r.Order = New Order With {.accountID = acct, .orderType = OrderBase.EnumOrderType.Template, .orderedQuantity = 100}
        r.Order.Add(entry)
        entry.Add(New Order With {.orderAction = OrderBase.enumOrderAction.Sell, .priceType = OrderBase.EnumPriceType.Limit, .limitPrice = 9.9D, .OriginalLegPrice = 9.9D, .orderedQuantity = 100})

        ' Placed online alone, its order takes the group's symbol when the pass validates it.
        r.PlaceOnline()
        Assert.True(r.IsValid)
        Dim q = m.DataManager.GetQuoteOrAdd(r.Order.Quote)
        q.bid = 10D : q.ask = 10.1D : q.lastTrade = 10.05D : q.IsDataReady = True

        Dim o = r.Order.Copy
        o.RobotGUID = r.ItemGUID
        o.SyncIDInfo()
        r.SetEnterExitOrders(o)
        r.RobotStatus = RobotBase.EnumRobotStatus.Trade_Pending
        m.Applications.Order.AddToQue(o)
        For pass = 1 To 2
            m.Applications.Order.ProcessBackGroundService()
            m.Applications.Order.ProcessAllPracticeData(acct)
        Next

        Assert.Equal(RobotBase.EnumRobotStatus.Trading, r.RobotStatus)
        Assert.Equal(100D, r.OrdersEntering.Single.filledQuantity)
        Dim exitRow = m.DataManager.PoolOfOrderList(acct).Items.Cast(Of OrderList).Single(Function(l) l.IsExitingTrade)
        Assert.Equal(r.ItemGUID, exitRow.RobotGUID)
    End Sub
End Class
