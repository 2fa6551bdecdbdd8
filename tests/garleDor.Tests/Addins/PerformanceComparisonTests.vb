Imports garleDor.Abstracts
Imports garleDor.Addin
Imports Xunit

''' <summary>007's Performance Comparison on the program's quotes, run as the condition engine runs it.</summary>
Public Class PerformanceComparisonTests

    <Fact>
    Public Sub ItComparesThePercentChangesSinceThePreviousClose()
        Dim m = NewMaster()
        For Each q In {("MSFT", 110D, 100D), ("GOOG", 190D, 200D), ("FB", 51D, 50D)}
            With m.Applications.Data.Quote(q.Item1)
                .lastTrade = q.Item2 : .prevClose = q.Item3 : .IsDataReady = True
            End With
        Next
        Dim a As New PerformanceComparisonAddin, i As New PerformanceComparisonInput With {.Symbols = "MSFT GOOG FB", .Target_Symbol = "MSFT"}
        Dim c As New MarketCondition With {.ConditionType = MarketCondition.GetConditionType(a.AddinInfo.AddinType), .Addin = a.AddinInfo, .AddinSolution = a, .Input = i}
        Dim Run = Function() CType(m.Applications.Conditions.GetConditionStatusDirect(c, Nothing, Nothing, New MarketConditonRequestArgument()).DataResult, QuoteSignalOutput).Data
        Assert.Equal(10.0, Run().Value)
        Assert.Equal(SignalOutputItem.EnumSignalType.Buy, Run().SignalType)
        i.Target_Symbol = "FB"
        Assert.Equal(SignalOutputItem.EnumSignalType.Hold, Run().SignalType)
        i.Criteria = PerformanceComparisonInput.EnumCriteria.Worst
        Assert.Equal(-5.0, Run().Value)
    End Sub

End Class
