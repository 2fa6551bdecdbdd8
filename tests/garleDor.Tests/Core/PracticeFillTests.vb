Imports garleDor.Abstracts
Imports garleDor.Data.DataContainers
Imports Xunit

' A practice order goes to the account's order list as a row (New OrderList(order), as
' ProcessNonFolderPracticeOrdersInQue makes it); the fill (ProcessOrderExecutedOnPracticeAccount)
' takes the row's position before it writes the fill, and reports the row as the order
' (ConvertToOrder) to ProcessOrderResponse, which finds a leg's root in the queue by
' RootOrderGUID (RobotPracticeFillTests runs the whole pass).
Public Class PracticeFillTests

    ' The fill as the practice pass writes it (its fills are complete).
    Private Shared Function Filled(row As OrderList, price As Decimal) As OrderList
        With row
            .executedPrice = price
            .filledQuantity = .orderedQuantity
            .orderStatus = OrderBase.EnumOrderStatus.Executed
        End With
        Return row
    End Function

    <Fact>
    Public Sub APracticeFillMakesAPositionOfItsQuantityThatALaterSaleCloses()
        Dim buyRow As New OrderList(New Order("MSFT") With {.accountID = "PRACTICE", .orderedQuantity = 100})
        Dim position = buyRow.ConvertToAccountPosition()
        Assert.Equal(100D, position.qty)
        ' Closing the position orders its whole quantity.
        Assert.Equal(100D, position.ConvertToOrder().orderedQuantity)
        Filled(buyRow, 10D)
        Dim sellRow = Filled(New OrderList(New Order("MSFT") With {.accountID = "PRACTICE", .orderAction = OrderBase.enumOrderAction.Sell, .orderedQuantity = 100}), 12D)
        ' CalculateWinLoss takes the processed rows whose quantity is not yet used up, and pairs
        ' the sale with the buy it reverses.
        Assert.True(buyRow.processed AndAlso Not buyRow.ProcessedQuantityComplete)
        Assert.True(sellRow.processed AndAlso Not sellRow.ProcessedQuantityComplete)
        Assert.True(sellRow.CanReverseTransactionIgnoreQuantity(buyRow))
    End Sub

    <Fact>
    Public Sub AFilledLegLeadsToItsRootAndItsRobot()
        ' The robot's GUID is on the root (PlaceRobotTrade) and reaches the leg through SyncIDInfo.
        Dim root As New Order("MSFT") With {.accountID = "PRACTICE", .RobotGUID = "robot-1"}
        Dim leg As New Order("MSFT") With {.orderedQuantity = 10, .AlertTarget = AlertItem.EnumAlertTarget.Sound,
                                           .RejectedOrderBehavior = OrderBase.EnumRejectedOrderBehavior.Silent}
        root.Add(leg)
        root.SyncIDInfo()
        Dim que As New DataPool
        que.Items.Add(root)

        Dim original = Filled(New OrderList(leg), 20D).ConvertToOrder()
        Assert.Same(root, que.GetByItemGUID(original.RootOrderGUID))
        Assert.True(original.IsRobotOrder AndAlso original.HasAlert)
        Assert.Equal(OrderBase.EnumRejectedOrderBehavior.Silent, original.RejectedOrderBehavior)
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
