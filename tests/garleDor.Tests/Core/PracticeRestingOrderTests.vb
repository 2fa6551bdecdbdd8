Imports garleDor.Abstracts
Imports garleDor.Core
Imports Xunit

' A practice order goes to the order list as a row and rests there until the quote reaches its
' price: a limit through OrderApplication.IsPriceConditionMet -> CanExecuteLimit; a stop-if-touched
' carries its trigger as a price condition (AttachTriggerConditionsBase) that ValidateCondition
' lets fill once the quote reaches it. Either fills at the quote.
Public Class PracticeRestingOrderTests

    <Fact>
    Public Sub APracticeLimitRestsUntilTheQuoteReachesIt()
        Dim m = NewMaster()
        Dim acct = OrderBase.GetPracticeAccountIDShared()
        ' A limit buy at 5 while the ask is 20.2 goes to the list as a row but is not processed
        ' and makes no position.
        Dim q = PracticeFillTests.QueueBuy(m, acct, 20D, 20.2D, OrderBase.EnumPriceType.Limit, 5D, 0D)
        Dim row = CType(m.DataManager.PoolOfOrderList(acct).Items.Single, OrderList)
        Assert.False(row.processed)
        Assert.Empty(m.DataManager.PoolOfAccountPositions(acct).Items)

        ' The ask of 4.9 is now below the limit of 5, so the next passes fill the row.
        q.bid = 4.8D : q.ask = 4.9D : q.lastTrade = 4.85D
        PracticeFillTests.RunPasses(m, acct)
        Assert.True(row.processed)
        ' The fill takes the quote's ask of 4.9, not the limit of 5; the comparison is to 4
        ' decimal places.
        Assert.Equal(4.9D, row.executedPrice, 4)
        Assert.Equal(100D, CType(m.DataManager.PoolOfAccountPositions(acct).Items.Single, AccountPosition).qty)
    End Sub

    <Fact>
    Public Sub AStopIfTouchedRestsUntilTheQuoteReachesItsTrigger()
        Dim m = NewMaster()
        Dim acct = OrderBase.GetPracticeAccountIDShared()
        ' The trigger of 25 is above the last trade of 20.1, so even an extra round of passes
        ' leaves no position.
        Dim q = PracticeFillTests.QueueBuy(m, acct, 20D, 20.2D, OrderBase.EnumPriceType.StopTouchedIfGTLast, 0D, 25D)
        PracticeFillTests.RunPasses(m, acct)
        Assert.Empty(m.DataManager.PoolOfAccountPositions(acct).Items)

        ' A last trade of 25.2 is above the trigger of 25, so the order fills at the ask of 25.3.
        q.bid = 25.1D : q.ask = 25.3D : q.lastTrade = 25.2D
        PracticeFillTests.RunPasses(m, acct)
        Assert.Equal(25.3D, CType(m.DataManager.PoolOfOrderList(acct).Items.Single, OrderList).executedPrice, 4)
        Assert.Equal(100D, CType(m.DataManager.PoolOfAccountPositions(acct).Items.Single, AccountPosition).qty)
    End Sub

    <Fact>
    Public Sub ASyntheticStopWaitsWhileTheQuoteHasNoTradePrice()
        Dim m = NewMaster()
        Dim acct = OrderBase.GetPracticeAccountIDShared()
        ' With bid and ask at 0 the last trade is 0 too, so the synthetic stop has no trade price
        ' to work from.
        PracticeFillTests.QueueBuy(m, acct, 0D, 0D, OrderBase.EnumPriceType.SyntheticStop)
        ' Both pools are searched because only the order's single existence is asserted, not which
        ' pool holds it.
        Dim o = m.DataManager.PoolOfOrderQue(acct).Items.Concat(m.DataManager.PoolOfOrderList(acct).Items).Cast(Of OrderBase).Single
        Assert.Equal(OrderBase.EnumPriceType.SyntheticStop, o.priceType)
        Assert.Equal(0D, o.stopPrice)
    End Sub

    <Fact>
    Public Sub CancellingByAnEqualPriceDistanceCancelsOnlyTheRestingLimitAtThatDistance()
        Dim m = NewMaster()
        Dim acct = OrderBase.GetPracticeAccountIDShared()
        PracticeFillTests.QueueBuy(m, acct, 20D, 20.2D, OrderBase.EnumPriceType.Limit, 5D, 0D)
        PracticeFillTests.QueueBuy(m, acct, 20D, 20.2D, OrderBase.EnumPriceType.Limit, 10D, 0D)
        ' With the ask at 20.2, the limit at 10 is 10.2 away and matches, while the limit at 5 is
        ' 15.2 away and does not.
        m.Applications.Order.CancelByPrice(acct, 10.2D, CommonShared.EnumQuotePriceType.Ask, CommonShared.EnumOperatorTypes_One_Operator.equals, CommonShared.EnumOrderPriceType.LimitPrice)
        Dim rows = m.DataManager.PoolOfOrderList(acct).Items.Cast(Of OrderList).ToList
        ' A cancel only marks the row for removal; the row itself stays in the pool.
        Assert.True(rows.Single(Function(r) r.limitPrice = 10D).MarkedForRemoval)
        Assert.False(rows.Single(Function(r) r.limitPrice = 5D).MarkedForRemoval)
    End Sub
End Class
