Imports garleDor.Abstracts
Imports garleDor.Addin
Imports Xunit

''' <summary>007's sell managers on an order's history, through the program's order part (e.garleDor.Order).</summary>
Public Class SellManagerTests

    ' A limit buy of 100 MSFT, filled, of which 30 were sold since; the order part is the stand-in
    ' the add-in rules tests use.
    Private ReadOnly m As New AddinRulesTests.AddinHost
    Private ReadOnly leg As New Order With {.Quote = New Quote("MSFT"), .orderAction = OrderBase.enumOrderAction.Buy, .priceType = OrderBase.EnumPriceType.Limit, .limitPrice = 50D}

    ''' <summary>
    ''' The root's history nets 100 bought less 30 sold, which is 70 shares, the quantity both tests
    ''' expect each sell to carry.
    ''' </summary>
    Public Sub New()
        Dim root As New Order With {.Quote = New Quote("MSFT")}
        root.OrderHistory.Add(New OrderHistoryReference With {.Quote = New Quote("MSFT"), .orderAction = OrderBase.enumOrderAction.Buy, .orderStatus = OrderBase.EnumOrderStatus.FILLED, .filledQuantity = 100})
        root.OrderHistory.Add(New OrderHistoryReference With {.Quote = New Quote("MSFT"), .orderAction = OrderBase.enumOrderAction.Sell, .orderStatus = OrderBase.EnumOrderStatus.FILLED, .filledQuantity = 30})
        ' It is set here so every GetData in these tests reads this history.
        m.Applications.Order.Root = root
    End Sub

    <Fact>
    Public Sub TheSellManagerSellsWhatIsLeftWithTheLegsPriceAndThenDisablesTheLeg()
        ' Convert_To_Market_Order False keeps the leg's Limit type on the sale, and
        ' Deactive_Associated_Leg True is what turns the leg itself to NoType_Disabled afterwards.
        Dim e As New Sell_ManagerInput With {.Mode = Sell_ManagerInput.EnumActivityMode.Sell_Remaining_Per_Associated_Order, .Convert_To_Market_Order = False, .Deactive_Associated_Leg = True, .Close_After_Sell = False, .AssociatedOrderInfo = New OrderProxy(leg)}
        ' The connection goes to the host m, so the sale lands in m's Placed list, and Single
        ' fails unless exactly one order was placed.
        e.garleDor = New AddInConnection(m)
        Dim r = New Sell_Manager().GetData(e)
        Dim sold = m.Applications.Order.Placed.Single
        Assert.Equal(70D, CDec(sold.orderedQuantity))
        Assert.Equal(OrderBase.enumOrderAction.Sell, sold.orderAction)
        Assert.Equal(OrderBase.EnumPriceType.Limit, sold.priceType)
        ' The change shows on leg, the object the OrderProxy wraps.
        Assert.Equal(OrderBase.EnumPriceType.NoType_Disabled, leg.priceType)
        Assert.True(r.IsValid)
    End Sub

    <Fact>
    Public Sub TheSingleSellManagerSellsWhatIsLeftAndReportsARejectedSale()
        Dim e As New Sell_Manager_SimpleInput With {.Mode = Sell_Manager_SimpleInput.EnumActivityMode.Sell_Remaining_Per_Associated_Order, .AssociatedOrderInfo = New OrderProxy(leg)}
        e.garleDor = New AddInConnection(m)
        Assert.True(New Sell_Manager_Simple().GetData(e).IsValid)
        Assert.Equal(70D, CDec(m.Applications.Order.Placed.Single.orderedQuantity))
        ' With Rejects on, the same input's next sale is refused and GetData reports it as not
        ' valid.
        m.Applications.Order.Rejects = True
        Assert.False(New Sell_Manager_Simple().GetData(e).IsValid)
    End Sub

End Class
