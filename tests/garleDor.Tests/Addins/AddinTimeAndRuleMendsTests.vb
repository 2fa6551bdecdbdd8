Imports garleDor
Imports garleDor.Addin
Imports Xunit

' 007's occurrences data miner and order distribution input, through the add-in pack's own code.
Public Class AddinTimeAndRuleMendsTests

    ' Five buy signals five minutes apart (10:00 to 10:20) as the one child of a data miner.
    Private Shared Function FiveSignals() As OccurrencesInput
        Dim s As New SignalOutput
        For i = 0 To 4
            s.Add(New SignalOutputItem(1D, New Date(2026, 1, 5, 10, 5 * i, 0), SignalOutputItem.EnumSignalType.Buy))
        Next
        Dim e As New OccurrencesInput With {.Window_Size = 10, .Window_Offset = 10, .Min_Occurrences = 2, .Max_Occurrences = 3}
        e.DataSource.Add(New DataMiningSource With {.DataSource = s, .ConditionStatus = New Abstracts.MarketConditionStatus})
        Return e
    End Function

    ' The offset is ten minutes, not ten events: each event's window runs from 20 to 10 minutes
    ' before it, so the 10:15 event finds two events (10:00, 10:05) and the 10:20 event three.
    <Fact>
    Public Sub AnOffsetInMinutesIsNotComparedWithTheEventCount()
        Dim r = New Occurrences().GetData(FiveSignals())
        Assert.False(r.Errors.HasErrors)
        Assert.Equal({15, 20}, r.Data.Select(Function(d) d.Date.Minute))
    End Sub

    ' The stop style from a custom price places stop orders from that price, not limit orders.
    <Fact>
    Public Sub AStopFromACustomPricePlacesStopOrders()
        Dim m = NewMaster()
        Dim acct = Abstracts.OrderBase.GetPracticeAccountIDShared()
        Dim root As New Abstracts.Order("MSFT") With {.accountID = acct, .orderType = Abstracts.OrderBase.EnumOrderType.Template, .orderedQuantity = 100}
        Dim leg As New Abstracts.Order("MSFT") With {.accountID = acct, .orderedQuantity = 100}
        root.Add(leg)
        root.SyncIDInfo()
        m.Applications.Order.AddToQue(root)
        m.DataManager.GetQuoteOrAdd(New Abstracts.Quote("MSFT")).IsDataReady = True
        Dim i As New OrderPlacementDistributedInput With {.Apply_Quantity = True, .orderedQuantity = 300, .Custom_Start_Price = 9.5D,
            .Price_Action_Type_Style = OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Stop_From_Custom_Price,
            .Order_Directive = OrderPlacementDistributedInput.EnumOrderDirective.Place_Orders_By_Adding_To_Current_leg,
            .AssociatedOrderInfo = New Abstracts.OrderProxy(leg)}
        i.garleDor = New AddInConnection(m)
        Assert.True(New OrderPlacementDistributed().GetData(i).IsValid)
        Assert.All(leg.Orders, Sub(o) Assert.Equal(Abstracts.OrderBase.EnumPriceType.Stop, o.priceType))
        Assert.Equal(9.5D, leg.Orders.First.stopPrice)
    End Sub

End Class
