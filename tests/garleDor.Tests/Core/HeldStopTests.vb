Imports garleDor.Abstracts
Imports garleDor.Core
Imports Xunit

' A practice bracket (entry with its target and stop under it; a price tower's, the three side by
' side under the root, goes the same way): the entry's fill sends the exits (the root's
' ProcessQueContingentOrderToMT4), the target rests and the stop is held while the price is above
' it; the root is a folder from then on. The queue pass looks at the started root's held leg again,
' so the stop goes out once the price falls through it.
Public Class HeldStopTests
    <Fact>
    Public Sub ABracketsHeldStopGoesOutOnceWhenThePriceFallsThroughItWhileTheTargetRests()
        Dim m = NewMaster()
        Dim acct = OrderBase.GetPracticeAccountIDShared()
        Dim root As New Order("MSFT") With {.accountID = acct, .orderedQuantity = 100}
        Dim entry As New Order("MSFT") With {.orderAction = OrderBase.enumOrderAction.Buy, .priceType = OrderBase.EnumPriceType.Limit, .limitPrice = 10D, .OriginalLegPrice = 10D, .orderedQuantity = 100}
        root.Add(entry)
        entry.Add(New Order("MSFT") With {.orderAction = OrderBase.enumOrderAction.Sell, .priceType = OrderBase.EnumPriceType.Limit, .limitPrice = 11D, .OriginalLegPrice = 11D, .orderedQuantity = 100})
        entry.Add(New Order("MSFT") With {.orderAction = OrderBase.enumOrderAction.Sell, .priceType = OrderBase.EnumPriceType.Stop, .stopPrice = 9.7D, .OriginalLegPrice = 9.7D, .orderedQuantity = 100})
        root.SyncIDInfo()
        Dim q = m.DataManager.GetQuoteOrAdd(root.Quote)
        q.bid = 9.99D : q.ask = 10D : q.lastTrade = 10D : q.IsDataReady = True
        m.Applications.Order.AddToQue(root)
        PracticeFillTests.RunPasses(m, acct)

        q.bid = 9.64D : q.ask = 9.66D : q.lastTrade = 9.65D
        PracticeFillTests.RunPasses(m, acct)
        PracticeFillTests.RunPasses(m, acct)

        ' One row per leg (entry, target, stop); the stop sold at the bid and closed the position.
        Dim rows = m.DataManager.PoolOfOrderList(acct).Items.Cast(Of OrderList).ToList
        Assert.Equal(3, rows.Count)
        Assert.Equal(9.64D, rows.Single(Function(l) l.IsExitingTrade AndAlso l.IsCompletelyFilled).executedPrice, 4)
        Assert.Equal(0D, m.DataManager.PoolOfAccountPositions(acct).Items.Cast(Of AccountPosition).Sum(Function(p) p.qty))
    End Sub
End Class
