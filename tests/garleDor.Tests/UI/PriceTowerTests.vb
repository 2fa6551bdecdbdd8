Imports garleDor.Abstracts
Imports Xunit

' The bracketed order form keeps its legs in PriceTowerPricePoints: only legs that are orders
' (a price and a quantity) go into the layout, with their trigger and the legs under them, and
' a quantity typed on the form reaches the legs that sync with it.
Public Class PriceTowerTests
    <Fact>
    Public Sub TheLayoutKeepsTheOrderLegsWithTheLegsUnderThem()
        Dim points As New PriceTowerPricePoints
        ' A price together with an ordered quantity makes this point an order leg.
        Dim target As New PriceTowerPricePoint(12D, OrderBase.EnumOrderPointType.Target) With {.orderedQuantity = 100}
        ' A leg nested under the target; the deep count and the layout include it.
        target.Orders.Add(New PriceTowerPricePoint(13D, OrderBase.EnumOrderPointType.Target) With {.orderedQuantity = 50, .IsContingentParallel = True})
        points.Items.Add(New PriceTowerPricePoint(10D, OrderBase.EnumOrderPointType.Entry) With {.orderedQuantity = 100})
        points.Items.Add(target)
        points.Items.Add(New PriceTowerPricePoint(9D, OrderBase.EnumOrderPointType.Stop))
        ' The entry, the target and the nested leg have quantities, but the stop has none, so the
        ' count is 3.
        Assert.Equal(3, points.GetDeepValidOrderLegCount)

        Dim back As New PriceTowerPricePoints
        ' Save and Load round-trip the layout, keeping only the legs that are orders.
        back.Load(points.Save)

        ' The stop without a quantity is dropped, which leaves 2 items and no stop.
        Assert.Equal(2, back.Items.Count)
        Assert.False(back.HasStop)
        ' ItemGUID survives the round trip, so the loaded target is the same point.
        Assert.Equal(target.ItemGUID, back.Target.ItemGUID)
        Dim leg = back.Target.Orders.Single
        Assert.Equal(13D, leg.Price)
        Assert.True(leg.IsContingentParallel)
        ' The valid prices include the nested leg, giving 10, 12 and 13.
        Assert.Equal(New Decimal() {10D, 12D, 13D}, back.GetAllValidPrices.ToArray)
        Assert.Equal(OrderBase.EnumTriggerType.StopMarket, New PriceTowerPricePoint(9D, OrderBase.EnumOrderPointType.Stop).Trail.TriggerType)
    End Sub

    <Fact>
    Public Sub ASyncedQuantityReachesOnlyTheLegsThatSync()
        Dim points As New PriceTowerPricePoints
        Dim entry As New PriceTowerPricePoint(10D, OrderBase.EnumOrderPointType.Entry)
        ' With SyncOrderInformation False, this leg keeps its own quantity of 30.
        Dim target As New PriceTowerPricePoint(12D, OrderBase.EnumOrderPointType.Target) With {.orderedQuantity = 30, .SyncOrderInformation = False}
        points.Items.Add(entry)
        points.Items.Add(target)

        ' With True, 200 is written to every leg that syncs; the target does not sync and keeps
        ' 30.
        points.UpdateQuantity(200, True)
        Assert.Equal(200D, entry.orderedQuantity)
        Assert.Equal(30D, target.orderedQuantity)
        ' With False, nothing is written, and the entry stays at 200.
        points.UpdateQuantity(500, False)
        Assert.Equal(200D, entry.orderedQuantity)

        Dim added As New PriceTowerPricePoint(11D, OrderBase.EnumOrderPointType.Stop)
        ' A new point without a quantity is flagged as needing data from the form.
        Assert.True(added.RequiresFormDatSync)
        ' It copies from the first global point that has a quantity, which is the entry at 200,
        ' and that clears the flag.
        added.SyncFromGlobal(points.GetFirstGlobalPointWithQuantity)
        Assert.Equal(200D, added.orderedQuantity)
        Assert.False(added.RequiresFormDatSync)
    End Sub
End Class
