Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Core
Imports Xunit

''' <summary>007's quote signal (BidAskSizeRatio, ratio 4 needed) as a condition, through the condition engine.</summary>
Public Class QuoteSignalConditionTests
    <Fact>
    Public Sub AQuoteSignalConditionHoldsOnlyWhenItsSignalFires()
        ' Both sizes start at 200, a ratio of 1, so the first status check fails. Raising the bid
        ' size to 800 gives 800 / 200 = 4, and the same request object then passes, so the status
        ' is worked out again from the pooled quote on each call.
        Dim m = NewMaster()
        Dim q = m.DataManager.GetQuoteOrAdd(New Quote("MSFT"))
        q.bidSize = 200 : q.askSize = 200
        Dim i As New Global.garleDor.BidAskSizeRatioInput With {.Symbol = "MSFT"}
        ' The connection gives the input this master's data, which is where the solution reads the
        ' quote that was changed above.
        i.garleDor = New AddInConnection(m)
        Dim t = AddinClassInfo.EnumAddinType.QuoteSignals
        ' GetConditionType derives the condition type from the add-in type, so this condition goes
        ' through the engine as a quote signal.
        Dim c As New MarketCondition With {.ConditionType = MarketCondition.GetConditionType(t), .Addin = New AddinClassInfo With {.AddinType = t}, .AddinSolution = New Global.garleDor.BidAskSizeRatio, .Input = i}
        Dim r = New MarketConditonRequestArgument(New MarketCondition() {c}, Nothing, Nothing, Nothing, Nothing)
        Assert.False(m.Applications.Conditions.GetConditionStatus(r).Valid)
        q.bidSize = 800
        Assert.True(m.Applications.Conditions.GetConditionStatus(r).Valid)
    End Sub
End Class
