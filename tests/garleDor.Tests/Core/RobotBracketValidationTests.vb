Imports garleDor.Abstracts
Imports garleDor.Core
Imports Xunit

' The robots' background pass (RobotApplication.ProcessBackGroundService) checks each online
' robot's bracket (Robot.IsValid -> Order.IsValid) before it marks the robot to trade: every leg
' that goes out, the entry above its exits too, needs a quantity.
Public Class RobotBracketValidationTests
    <Fact>
    Public Sub ABracketWhoseEntryHasNoQuantityIsRefused()
        Dim m = NewMaster()
        Dim robots As New RobotApplication(m, IOApplication.EnumDataStore.NoneSet)
        Dim root As New RobotGroupRoot, g As New RobotGroup, r As New Robot("Buyer")
        root.Add(g)
        g.Add(r)
        ' The root as Start keeps it.
        robots.Items.Add(root)
        robots.RobotRoot = root
        g.SettingsGroup.Symbol = "MSFT"
        Dim entry As New Order With {.orderAction = OrderBase.enumOrderAction.Buy, .priceType = OrderBase.EnumPriceType.Limit, .limitPrice = 10.2D}
        r.Order = New Order With {.accountID = OrderBase.GetPracticeAccountIDShared(), .orderType = OrderBase.EnumOrderType.Template, .orderedQuantity = 100}
        r.Order.Add(entry)
        entry.Add(New Order With {.orderAction = OrderBase.enumOrderAction.Sell, .priceType = OrderBase.EnumPriceType.Limit, .limitPrice = 11D, .orderedQuantity = 100})
        r.PlaceOnline()

        robots.ProcessBackGroundService()
        Assert.False(r.MarkForOrderProcessing)
        Assert.Equal("The order's quantity must be greater than 0.", r.Errors.Single.Problem)

        entry.orderedQuantity = 100
        robots.ProcessBackGroundService()
        Assert.True(r.MarkForOrderProcessing)
    End Sub
End Class
