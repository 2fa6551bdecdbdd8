Imports garleDor.Abstracts
Imports garleDor.Core
Imports Xunit

' A practice order goes to the order list as a row and rests there until the quote reaches its
' price: a limit through OrderApplication.IsPriceConditionMet -> CanExecuteLimit; a stop-if-touched
' carries its trigger as a price condition (AttachTriggerConditionsBase) that ValidateCondition
' lets fill once the quote reaches it. Either fills at the quote.
Public Class PracticeRestingOrderTests

    ''' <summary>Queues a practice buy of 100 MSFT of the given price type while the quote is 20/20.2, runs the passes and gives the quote.</summary>
    Private Shared Function QueueBuyAway(m As MasterApplication, acct As String, priceType As OrderBase.EnumPriceType, limitPrice As Decimal, stopPrice As Decimal) As Quote
        Dim buy As New Order("MSFT") With {.accountID = acct, .orderAction = OrderBase.enumOrderAction.Buy, .priceType = priceType, .limitPrice = limitPrice, .stopPrice = stopPrice, .orderedQuantity = 100}
        Dim q = m.DataManager.GetQuoteOrAdd(buy.Quote)
        q.bid = 20D : q.ask = 20.2D : q.lastTrade = 20.1D : q.IsDataReady = True
        m.Applications.Order.AddToQue(buy)
        PracticeFillTests.RunPasses(m, acct)
        Return q
    End Function

    <Fact>
    Public Sub APracticeLimitRestsUntilTheQuoteReachesIt()
        Dim m = NewMaster()
        Dim acct = OrderBase.GetPracticeAccountIDShared()
        Dim q = QueueBuyAway(m, acct, OrderBase.EnumPriceType.Limit, 5D, 0D)
        Dim row = CType(m.DataManager.PoolOfOrderList(acct).Items.Single, OrderList)
        Assert.False(row.processed)
        Assert.Empty(m.DataManager.PoolOfAccountPositions(acct).Items)

        q.bid = 4.8D : q.ask = 4.9D : q.lastTrade = 4.85D
        PracticeFillTests.RunPasses(m, acct)
        Assert.True(row.processed)
        Assert.Equal(4.9D, row.executedPrice, 4)
        Assert.Equal(100D, CType(m.DataManager.PoolOfAccountPositions(acct).Items.Single, AccountPosition).qty)
    End Sub

    <Fact>
    Public Sub AStopIfTouchedRestsUntilTheQuoteReachesItsTrigger()
        Dim m = NewMaster()
        Dim acct = OrderBase.GetPracticeAccountIDShared()
        Dim q = QueueBuyAway(m, acct, OrderBase.EnumPriceType.StopTouchedIfGTLast, 0D, 25D)
        PracticeFillTests.RunPasses(m, acct)
        Assert.Empty(m.DataManager.PoolOfAccountPositions(acct).Items)

        q.bid = 25.1D : q.ask = 25.3D : q.lastTrade = 25.2D
        PracticeFillTests.RunPasses(m, acct)
        Assert.Equal(25.3D, CType(m.DataManager.PoolOfOrderList(acct).Items.Single, OrderList).executedPrice, 4)
        Assert.Equal(100D, CType(m.DataManager.PoolOfAccountPositions(acct).Items.Single, AccountPosition).qty)
    End Sub
End Class
