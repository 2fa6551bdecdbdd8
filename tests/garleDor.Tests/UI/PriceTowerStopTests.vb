Imports garleDor.Abstracts
Imports Xunit

' A stop point on the price tower starts with the StopMarket trigger. The tower's classes class it
' as a plain stop (no trail, no special limit or stop), so Order_Price_Tower keeps its leg a STOP
' at the point's price; a StopLimit trigger likewise reaches the tower's own StopLimit branch.
Public Class PriceTowerStopTests
    <Fact>
    Public Sub AStopPointsTriggerIsAPlainStop()
        Dim points As New PriceTowerPricePoints
        Dim t = New PriceTowerPricePoint(9D, OrderBase.EnumOrderPointType.Stop).Trail.TriggerType
        Assert.False(points.Trails(t))
        Assert.False(points.IsSpecialLimitType(t))
        Assert.False(points.IsSpecialStopType(t))
        Assert.Equal(OrderBase.EnumPriceType.STOP, Order.ConvertToEnumPriceType(t))
        Assert.False(points.IsSpecialStopType(OrderBase.EnumTriggerType.StopLimit))
    End Sub
End Class
