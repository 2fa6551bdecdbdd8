Imports garleDor.Abstracts
Imports Xunit

' A stop-if-touched practice row carries its trigger as a price condition
' (IsPriceConditionMet -> AttachTriggerConditionsBase); ValidateCondition lets it fill once the
' quote reaches the trigger.
Public Class PracticeStopIfTouchedTests
    <Fact>
    Public Sub AStopIfTouchedRestsUntilTheQuoteReachesItsTrigger()
        Dim m = NewMaster()
        Dim acct = OrderBase.GetPracticeAccountIDShared()
        Dim buy As New Order("MSFT") With {.accountID = acct, .orderAction = OrderBase.enumOrderAction.Buy, .priceType = OrderBase.EnumPriceType.StopTouchedIfGTLast, .stopPrice = 25D, .orderedQuantity = 100}
        Dim q = m.DataManager.GetQuoteOrAdd(buy.Quote)
        q.bid = 20D : q.ask = 20.2D : q.lastTrade = 20.1D : q.IsDataReady = True
        m.Applications.Order.AddToQue(buy)
        PracticeFillTests.RunPasses(m, acct)
        PracticeFillTests.RunPasses(m, acct)
        Assert.Empty(m.DataManager.PoolOfAccountPositions(acct).Items)

        q.bid = 25.1D : q.ask = 25.3D : q.lastTrade = 25.2D
        PracticeFillTests.RunPasses(m, acct)
        Assert.Equal(25.3D, CType(m.DataManager.PoolOfOrderList(acct).Items.Single, OrderList).executedPrice, 4)
        Assert.Equal(100D, CType(m.DataManager.PoolOfAccountPositions(acct).Items.Single, AccountPosition).qty)
    End Sub
End Class
