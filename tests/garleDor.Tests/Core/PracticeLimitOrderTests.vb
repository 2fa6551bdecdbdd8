Imports garleDor.Abstracts
Imports Xunit

' A practice limit order goes to the order list as a row and rests there until the quote reaches
' its limit (OrderApplication.IsPriceConditionMet -> CanExecuteLimit); it fills at the quote.
Public Class PracticeLimitOrderTests
    <Fact>
    Public Sub APracticeLimitRestsUntilTheQuoteReachesIt()
        Dim m = NewMaster()
        Dim acct = OrderBase.GetPracticeAccountIDShared()
        Dim buy As New Order("MSFT") With {.accountID = acct, .orderAction = OrderBase.enumOrderAction.Buy, .priceType = OrderBase.EnumPriceType.Limit, .limitPrice = 5D, .orderedQuantity = 100}
        Dim q = m.DataManager.GetQuoteOrAdd(buy.Quote)
        q.bid = 20D : q.ask = 20.2D : q.lastTrade = 20.1D : q.IsDataReady = True
        m.Applications.Order.AddToQue(buy)
        PracticeFillTests.RunPasses(m, acct)
        Dim row = CType(m.DataManager.PoolOfOrderList(acct).Items.Single, OrderList)
        Assert.False(row.processed)
        Assert.Empty(m.DataManager.PoolOfAccountPositions(acct).Items)

        q.bid = 4.8D : q.ask = 4.9D : q.lastTrade = 4.85D
        PracticeFillTests.RunPasses(m, acct)
        Assert.True(row.processed)
        Assert.Equal(4.9D, row.executedPrice, 4)
        Assert.Equal(100D, CType(m.DataManager.PoolOfAccountPositions(acct).Items.Single, AccountPosition).qty)
    End Sub
End Class
