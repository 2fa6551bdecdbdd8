Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Core
Imports Xunit

Namespace ConditionAddins

    ''' <summary>A signal stamped with the time a quote fired it (007's quote-based signals use Now), through the condition engine.</summary>
    Public Class QuoteTimeSignalConditionTests

        <Fact>
        Public Sub ASignalFiredByAQuoteDuringTheLatestBarHolds()
            ' The bars sit in a master of their own, reached only through the input's connection,
            ' while the condition is run by a separate new master.
            Dim bars As New BarsMaster
            Dim open = New Date(2026, 3, 2, 9, 30, 0)
            bars.Applications.Data.Bars.Data.Add(New Global.garleDor.Data.HistoricalDataPoint With {.Date = open})
            ' Two minutes after the open of the only bar falls inside that latest bar, which is
            ' when this condition holds.
            Dim i As New BarSignalInput With {.FiredAt = open.AddMinutes(2), .Fired = SignalOutputItem.EnumSignalType.Buy}
            i.garleDor = New AddInConnection(bars)
            ' Unlike the quote-signal case, the condition type is set directly to
            ' ScriptStrategyType while the add-in type is Signals.
            Dim c As New MarketCondition With {.ConditionType = MarketCondition.EnumConditionTypes.ScriptStrategyType, .Addin = New AddinClassInfo With {.AddinType = AddinClassInfo.EnumAddinType.Signals}, .AddinSolution = New BarSignal, .Input = i}
            Assert.True(NewMaster().Applications.Conditions.GetConditionStatus(New MarketConditonRequestArgument(New MarketCondition() {c}, Nothing, Nothing, Nothing, Nothing)).Valid)
        End Sub

    End Class

End Namespace
