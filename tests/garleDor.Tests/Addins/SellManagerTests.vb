Imports garleDor.Abstracts
Imports garleDor.Addin
Imports Xunit

''' <summary>007's sell managers on an order's history, through the program's order part (e.garleDor.Order).</summary>
Public Class SellManagerTests

    ''' <summary>The program's order part as a sell manager reaches it: the root order and the orders placed.</summary>
    Public Class OrdersHost
        Public Property Root As Order
        Public Property Placed As New List(Of Order)
        Public Property Rejects As Boolean
        Public Function GetAssociatedRootOrder(e As Object) As Object
            Return Root
        End Function
        Public Function PlaceOrder(o As Object) As Object
            Placed.Add(CType(o, Order))
            Dim r As New Global.garleDor.Response.GenericResponse(Of Order)
            If Rejects Then r.Errors.Add("rejected")
            Return r
        End Function
        Public Function CancelOrderInOrderQueue(o As Object) As Object
            Return New Global.garleDor.Response.BasicResponse
        End Function
    End Class
    Public Class OrdersApplications
        Public ReadOnly Property Order As New OrdersHost
    End Class
    Public Class OrdersMaster
        Public ReadOnly Property Applications As New OrdersApplications
    End Class

    ' A limit buy of 100 MSFT, filled, of which 30 were sold since.
    Private ReadOnly m As New OrdersMaster
    Private ReadOnly leg As New Order With {.Quote = New Quote("MSFT"), .orderAction = OrderBase.enumOrderAction.Buy, .priceType = OrderBase.EnumPriceType.Limit, .limitPrice = 50D}

    Public Sub New()
        Dim root As New Order With {.Quote = New Quote("MSFT")}
        root.OrderHistory.Add(New OrderHistoryReference With {.Quote = New Quote("MSFT"), .orderAction = OrderBase.enumOrderAction.Buy, .orderStatus = OrderBase.EnumOrderStatus.FILLED, .filledQuantity = 100})
        root.OrderHistory.Add(New OrderHistoryReference With {.Quote = New Quote("MSFT"), .orderAction = OrderBase.enumOrderAction.Sell, .orderStatus = OrderBase.EnumOrderStatus.FILLED, .filledQuantity = 30})
        m.Applications.Order.Root = root
    End Sub

    <Fact>
    Public Sub TheSellManagerSellsWhatIsLeftWithTheLegsPriceAndThenDisablesTheLeg()
        Dim e As New Sell_ManagerInput With {.Mode = Sell_ManagerInput.EnumActivityMode.Sell_Remaining_Per_Associated_Order, .Convert_To_Market_Order = False, .Deactive_Associated_Leg = True, .Close_After_Sell = False, .AssociatedOrderInfo = New OrderProxy(leg)}
        e.garleDor = New AddInConnection(m)
        Dim r = New Sell_Manager().GetData(e)
        Dim sold = m.Applications.Order.Placed.Single
        Assert.Equal(70D, CDec(sold.orderedQuantity))
        Assert.Equal(OrderBase.enumOrderAction.Sell, sold.orderAction)
        Assert.Equal(OrderBase.EnumPriceType.Limit, sold.priceType)
        Assert.Equal(OrderBase.EnumPriceType.NoType_Disabled, leg.priceType)
        Assert.True(r.IsValid)
    End Sub

    <Fact>
    Public Sub TheSingleSellManagerSellsWhatIsLeftAndReportsARejectedSale()
        Dim e As New Sell_Manager_SimpleInput With {.Mode = Sell_Manager_SimpleInput.EnumActivityMode.Sell_Remaining_Per_Associated_Order, .AssociatedOrderInfo = New OrderProxy(leg)}
        e.garleDor = New AddInConnection(m)
        Assert.True(New Sell_Manager_Simple().GetData(e).IsValid)
        Assert.Equal(70D, CDec(m.Applications.Order.Placed.Single.orderedQuantity))
        m.Applications.Order.Rejects = True
        Assert.False(New Sell_Manager_Simple().GetData(e).IsValid)
    End Sub

End Class
