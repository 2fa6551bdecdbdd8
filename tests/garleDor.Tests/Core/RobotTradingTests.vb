Imports garleDor.Abstracts
Imports garleDor.Core
Imports Xunit

' A robot the background pass marked (its conditions held) is a trading candidate when the placing
' step collects them, and its model order is placed as a robot order for the account of that order.
Public Class RobotTradingTests
    <Fact>
    Public Sub AMarkedRobotThatNeverTradedPlacesItsOrder()
        Dim app As New RobotApplication(Nothing, IOApplication.EnumDataStore.NoneSet)
        Dim root As New RobotGroupRoot
        Dim g As New RobotGroup
        root.Add(g)
        Dim r As New Robot("Buyer")
        g.Add(r)
        app.RobotRoot = root
        r.Order = New Order("MSFT") With {.accountID = "PRACTICE", .BrokerID = "0", .orderAction = OrderBase.enumOrderAction.Buy,
                                          .priceType = OrderBase.EnumPriceType.Market, .orderedQuantity = 100}
        ' Never traded: its order queue is its model order's account's (PoolOfOrderQue takes no Nothing).
        Assert.Equal("PRACTICE", r.OrderAccountID)
        r.PlaceOnline()
        r.Trigger()

        ' Everything up to Master.Applications.Order.PlaceOrder runs; the master holds WPF types and
        ' isn't there under Mono, so the hand-over itself ends the call.
        Dim placing = Record.Exception(Sub() app.PlaceTradesForAllTradeCandiates(root))
        Assert.IsType(Of NullReferenceException)(placing)
        Assert.Contains("PlaceRobotTrade", placing.StackTrace)
        Assert.Equal(RobotBase.EnumRobotStatus.Trade_Pending, r.RobotStatus)
        Assert.Equal(Robot.EnumOrderEnterExistStyle.EnteringOnly, r.OrderEnterExitStyle)
        Assert.True(root.IsDirty)
    End Sub
End Class
