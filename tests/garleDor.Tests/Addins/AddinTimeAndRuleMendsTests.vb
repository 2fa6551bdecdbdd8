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

    ' Settings store the style's number; the stop and the limit custom-price styles each load back as themselves.
    <Fact>
    Public Sub StopAndLimitCustomPriceStylesLoadBackApart()
        For Each name In {"Stop_From_Custom_Price", "Limit_From_Custom_Price"}
            Dim style = CType([Enum].Parse(GetType(OrderPlacementDistributedInput.EnumPriceActionTypeStyle), name), OrderPlacementDistributedInput.EnumPriceActionTypeStyle)
            Dim loaded As New OrderPlacementDistributedInput
            loaded.Load(New OrderPlacementDistributedInput With {.Price_Action_Type_Style = style}.Save)
            Assert.Equal(name, loaded.Price_Action_Type_Style.ToString)
        Next
    End Sub

End Class
