Imports garleDor.Abstracts
Imports garleDor.Core
Imports Xunit

' A practice order goes to the account's order list as a row (ProcessNonFolderPracticeOrdersInQue);
' the fill (ProcessOrderExecutedOnPracticeAccount) makes or reduces the position, and the queue
' pass works out the day's win/loss (CalculateWinLoss). A leg's fill reaching its root and robot
' is RobotPracticeFillTests'.
Public Class PracticeFillTests

    ' The order queue's pass and the practice pass, as the program runs them.
    Friend Shared Sub RunPasses(m As MasterApplication, acct As String)
        For pass = 1 To 2
            m.Applications.Order.ProcessBackGroundService()
            m.Applications.Order.ProcessAllPracticeData(acct)
        Next
    End Sub

    ''' <summary>Queues a practice buy of 100 MSFT of the given price type while the quote is bid/ask, runs the passes and gives the quote.</summary>
    Friend Shared Function QueueBuy(m As MasterApplication, acct As String, bid As Decimal, ask As Decimal, Optional priceType As OrderBase.EnumPriceType = OrderBase.EnumPriceType.Market, Optional limitPrice As Decimal = 0D, Optional stopPrice As Decimal = 0D) As Quote
        Dim buy As New Order("MSFT") With {.accountID = acct, .orderAction = OrderBase.enumOrderAction.Buy, .priceType = priceType, .limitPrice = limitPrice, .stopPrice = stopPrice, .orderedQuantity = 100}
        Dim q = m.DataManager.GetQuoteOrAdd(buy.Quote)
        q.bid = bid : q.ask = ask : q.lastTrade = (bid + ask) / 2 : q.IsDataReady = True
        m.Applications.Order.AddToQue(buy)
        RunPasses(m, acct)
        Return q
    End Function

    <Fact>
    Public Sub APracticeSaleLeavesTheRestOfThePositionCreditsTheCashLessTheBrokerFeeAndItsWinLossPairsTheSale()
        Dim m = NewMaster()
        Dim acct = OrderBase.GetPracticeAccountIDShared()
        Dim cash = m.Applications.Config.Practice_Account
        Dim q = QueueBuy(m, acct, 10D, 10.1D)
        Dim afterBuy = cash.AccountSize
        q.bid = 12D : q.ask = 12.1D : q.lastTrade = 12.05D
        m.Applications.Order.AddToQue(New Order("MSFT") With {.accountID = acct, .orderAction = OrderBase.enumOrderAction.Sell, .priceType = OrderBase.EnumPriceType.Market, .orderedQuantity = 60})
        RunPasses(m, acct)

        Assert.Equal(40D, CType(m.DataManager.PoolOfAccountPositions(acct).Items.Single, AccountPosition).qty)
        ' The sale at the bid brings 60 × 12, less the fee of the trade.
        Assert.Equal(720.0 - cash.PerTradeCost, CDbl(cash.AccountSize - afterBuy), 0.01)
        ' The next queue pass works out the day the fill asked for: the buy filled at the ask, the
        ' sale at the bid, 60 × (12 − 10.1).
        m.Applications.Order.ProcessBackGroundService()
        Dim day = m.Applications.Order.GetIntradayDetail(acct)
        Assert.Equal(114D, day.IntradayMarketValue, 4)
        Assert.Equal(1, day.Sells)
    End Sub

    <Fact>
    Public Sub AnOrderWithoutSymbolOrQuantityIsRefusedWithItsProblems()
        Dim o As New Order With {.accountID = "12345"}
        Assert.False(o.IsValid)
        Assert.Equal(2, o.Errors.Count)
        o.symbol = "MSFT"
        o.orderedQuantity = 10
        Assert.True(o.IsValid)
        Assert.Empty(o.Errors)
        ' A root goes out through its legs: each needs a quantity; a symbol selector above them
        ' gives them their symbol.
        Dim root As New Order With {.SymbolSelector = New SymbolSelectorSetting With {.Enabled = True}}
        root.Add(New Order With {.orderedQuantity = 5})
        root.Add(New Order)
        Assert.False(root.IsValid)
        Assert.Equal("The order's quantity must be greater than 0.", root.Errors.Single.Problem)
    End Sub
End Class
