Imports garleDor.Abstracts
Imports garleDor.Core
Imports Xunit

' Orders: the day's profit and loss matches each exit with the entry it closes (the rule of
' OrderApplication.CalculateWinLoss); the desk's own price types take their
' prices from the quote; a root order keeps what the broker reported for its legs; the linked
' position's PnL data point gives percent or dollars as asked; the latest price is measured against
' the linked order's limit.
Public Class OrderTests

    Private Shared Function Fill(action As OrderBase.enumOrderAction, qty As Decimal, price As Decimal, hour As Integer) As OrderList
        Return New OrderList With {.accountID = "PRACTICE", .symbol = "MSFT", .orderAction = action, .orderedQuantity = qty, .filledQuantity = qty,
                                   .executedPrice = price, .orderStatus = OrderBase.EnumOrderStatus.Executed, .orderExecutedTime = New Date(2026, 12, 15, hour, 0, 0)}
    End Function

    <Fact>
    Public Sub AnExitMatchesTheEntryItClosesAndTheirValuesGiveTheProfit()
        ' The rule OrderApplication.CalculateWinLoss adds up per matched pair (its master can't load
        ' under Mono: MasterApplication holds WPF types).
        Dim buy = Fill(OrderBase.enumOrderAction.Buy, 100, 10D, 10), sell = Fill(OrderBase.enumOrderAction.Sell, 100, 12.5D, 11)
        Dim shortSale = Fill(OrderBase.enumOrderAction.SellShort, 50, 20D, 12), cover = Fill(OrderBase.enumOrderAction.Buy_to_Cover, 50, 21D, 13)
        Assert.True(sell.CanReverseTransactionIgnoreQuantity(buy) AndAlso cover.CanReverseTransactionIgnoreQuantity(shortSale))
        Assert.False(cover.CanReverseTransactionIgnoreQuantity(buy))
        ' A fill counts with the status the practice fill and the brokers set.
        Assert.True(buy.processed AndAlso sell.processed)
        Assert.Equal(250D, buy.GetMarketValueBasedOnEnterExit(100) + sell.GetMarketValueBasedOnEnterExit(100))
        Assert.Equal(-50D, shortSale.GetMarketValueBasedOnEnterExit(50) + cover.GetMarketValueBasedOnEnterExit(50))
    End Sub

    <Fact>
    Public Sub ACopyOfAnOrderIsTheWholeOrder()
        ' The queue, the provider engine and the order forms copy orders through Save and Load.
        Dim root As New Order("MSFT") With {.accountID = "12345"}
        root.Quote.strikePrice = 30D
        root.Add(New Order("MSFT") With {.orderAction = OrderBase.enumOrderAction.Sell, .limitPrice = 31D})
        root.CancelConditions.Add(New MarketCondition With {.Title = "stop"})
        Dim c = CType(root.Copy, Order)
        Assert.Equal(30D, c.Quote.strikePrice)
        Assert.Equal(31D, c.Orders.Single.limitPrice)
        Assert.Equal(root.Orders.Single.ItemGUID, c.Orders.Single.ItemGUID)
        Assert.Equal("stop", c.CancelConditions.Single.Title)
    End Sub

    <Fact>
    Public Sub AnOrderFormsOrderIsPlacedForTheSelectedAccountOrGroup()
        Dim o As New Order
        o.LoadAccounts(New Account With {.accountID = "12345", .BrokerID = "B1"})
        Assert.Equal("12345", o.accountID)
        Assert.Equal("B1", o.BrokerID)
        Assert.False(o.IsGroupedAccount)
        Dim g As New AccountGroup With {.accountID = "G1"}
        g.Accounts.Add(New Account With {.accountID = "12345"})
        o.LoadAccounts(g)
        Assert.True(o.IsGroupedAccount AndAlso o.accountID = "G1")
    End Sub

    <Fact>
    Public Sub TheEngineSendsANewLiveOrderOrAModificationButNotASentOrder()
        Dim o As New Order With {.accountID = "12345", .orderId = "B-9"}
        Assert.False(o.IsExecutableLiveSingularOrder)
        o.IsModifedOrder = True
        Assert.True(o.IsExecutableLiveSingularOrder)
        Assert.True(New Order With {.accountID = "12345"}.IsExecutableLiveSingularOrder)
        ' A root goes out through its legs, not as an order of its own.
        Dim root As New Order With {.accountID = "12345"}
        root.Add(New Order)
        Assert.False(root.IsExecutableLiveSingularOrder)
    End Sub

    <Fact>
    Public Sub ATrailingTriggerFollowsTheMarketAndNeverBacksOff()
        Dim q As New Quote("MSFT")
        Dim sale As New Order With {.orderAction = OrderBase.enumOrderAction.Sell, .TrailByType = OrderBaseSupersub.EnumTrailByType.Value, .trailPrice = 1D}
        For Each last In {50D, 52D, 51D}
            q.lastTrade = last
            sale.SetTrailTriggerPrice(q)
        Next
        Assert.Equal(51D, sale.triggerPrice)
        Dim buy As New Order With {.orderAction = OrderBase.enumOrderAction.Buy, .trailPrice = 2D}
        For Each last In {50D, 45D, 48D}
            q.lastTrade = last
            buy.SetTrailTriggerPrice(q)
        Next
        ' Not by value: 2 percent above the lowest price seen.
        Assert.Equal(45.9D, buy.triggerPrice)
        ' A short cover buys: it trails above the lowest price, as a buy does.
        Dim cover As New Order With {.orderAction = OrderBase.enumOrderAction.Buy_to_Cover, .TrailByType = OrderBaseSupersub.EnumTrailByType.Value, .trailPrice = 1D}
        For Each last In {50D, 45D, 48D}
            q.lastTrade = last
            cover.SetTrailTriggerPrice(q)
        Next
        Assert.Equal(46D, cover.triggerPrice)
    End Sub

    <Fact>
    Public Sub QuotePricedTypesTakeTheirPriceAndOffsetFromTheQuote()
        Dim q As New Quote("MSFT") With {.bid = 10D, .ask = 10.2D, .lastTrade = 10.2D, .high = 10.6D, .low = 9.8D}
        Dim atBid As New Order With {.priceType = OrderBase.EnumPriceType.Bid, .TrailByType = OrderBaseSupersub.EnumTrailByType.Value, .VariablePriceOffset = -0.05D}
        Assert.True(atBid.IsLimitPriceType AndAlso atBid.IsSpecialLimitPriceType)
        Assert.Equal(9.95D, atBid.GetFinalLimitPrice(Order.GetBaseVariblePrice(atBid.priceType, q), atBid))
        Assert.Equal(10.2D, Order.GetBaseVariblePrice(OrderBase.EnumPriceType.VWAP, q))
        ' A stop-if-touched order is a desk stop; a stop it was given stands, else the trigger price plus the offset.
        Dim touched As New Order With {.priceType = OrderBase.EnumPriceType.StopTouchedIfLTBid, .VariablePriceOffset = 10D}
        Assert.True(touched.IsStopPriceType AndAlso touched.IsSpecialStopPriceType)
        Assert.Equal(11D, touched.GetFinalStopPrice(10D, touched))
        touched.stopPrice = 9.5D
        Assert.Equal(9.5D, touched.GetFinalStopPrice(10D, touched))
        touched.ConcertToStopIfSendStoptoBrokerType()
        Assert.Equal(OrderBase.EnumPriceType.STOP, touched.priceType)
    End Sub

    <Fact>
    Public Sub TheRootKeepsWhatTheBrokerReportedForItsLeg()
        Dim root As New Order
        Dim leg As New Order With {.orderAction = OrderBase.enumOrderAction.SellShort, .orderedQuantity = 10}
        root.Add(leg)
        root.AddOrderHistory(leg)
        Dim report As New OrderList(leg) With {.orderId = "B-7", .filledQuantity = 10, .executedPrice = 20.5D, .orderStatus = OrderBase.EnumOrderStatus.FilledFully}
        Assert.False(report.CanAttemptExecute)
        root.AttachOrderResponseInfo(report, leg)
        Assert.Equal(20.5D, root.ResponseExecutedPrice)
        Assert.True(root.ResponseWasSoldSHort)
        Assert.Equal(OrderBase.EnumOrderStatus.FilledFully, root.LastAssociatedOrderStatus)
        Assert.True(root.GetHistoricalOrderByOrderID("B-7").IsCompletelyFilled)
        ' A leg that follows it is priced from that fill.
        Dim linked As New Order
        leg.Add(linked)
        Assert.Same(root.GetHistoricalOrderByOrderID("B-7"), root.GetRelativeOrder(linked))
    End Sub

    <Fact>
    Public Sub TheLinkedPositionsPnlComesInPercentOrDollarsAsAsked()
        ' A robot's or add-in's data point: 100 MSFT that cost 1000, last traded at 12.
        Dim m = NewMaster()
        Dim p As New AccountPosition With {.symbol = "MSFT", .qty = 100, .costBasis = 1000D}
        p.Quote.lastTrade = 12D
        m.DataManager.PoolOfAccountPositions("12345").AddIfNotExistByGUID(p)
        Dim ask = Function(t As Addin.AddInOrderApplication.EnumOrderDatPointType) m.Applications.Order.GetOrderDataPoint(New Arguments.OrderDataPointArgument With {.accountID = "12345", .AssociatedOrder = New Order("MSFT"), .Data_Point_Type = t}).Data
        Assert.Equal(20D, ask(Addin.AddInOrderApplication.EnumOrderDatPointType.GET_LINKED_POSITION_PNL_PERCENT))
        Assert.Equal(200D, ask(Addin.AddInOrderApplication.EnumOrderDatPointType.GET_LINKED_POSITION_PNL_DOLLAR))
    End Sub

    <Fact>
    Public Sub TheLatestPriceIsMeasuredAgainstTheLinkedOrdersLimit()
        ' A run's root order for MSFT, its limit order at 10 and a last trade of 10.2.
        Dim m = NewMaster()
        Dim root As New Order("MSFT") With {.accountID = "12345"}
        m.DataManager.PoolOfOrderQue("12345").AddIfNotExistByGUID(root)
        m.DataManager.PoolOfOrderList("12345").AddIfNotExistByGUID(New OrderList With {.accountID = "12345", .symbol = "MSFT", .limitPrice = 10D})
        m.Applications.Data.Quote("MSFT").lastTrade = 10.2D
        Dim r = m.Applications.Order.GetOrderDataPoint(New Arguments.OrderDataPointArgument With {.accountID = "12345", .AssociatedOrder = New Order("MSFT") With {.accountID = "12345", .RootOrderGUID = root.ItemGUID},
                                                       .Data_Point_Type = Addin.AddInOrderApplication.EnumOrderDatPointType.LINKED_LASTEST_PRICE_VS_Modify_ENTRY_RISK_DOLLAR})
        Assert.Empty(r.Errors)
        Assert.Equal(0.2D, r.Data)
    End Sub

End Class
