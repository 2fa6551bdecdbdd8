Imports garleDor.Abstracts
Imports garleDor.Addin
Imports Xunit

''' <summary>007's Performance Comparison on the program's quotes, run as the condition engine runs it.</summary>
Public Class PerformanceComparisonTests

    ' MSFT +10 %, GOOG -5 %, FB +2 %, AAPL -1 % since the previous close.
    Private ReadOnly m As Core.MasterApplication = NewMaster()
    ''' <summary>
    ''' Both this input and c are fresh per test, because xUnit builds a new instance for each fact,
    ''' so a test can change Symbols, Target_Symbol or Criteria without touching the others.
    ''' </summary>
    Private ReadOnly i As New PerformanceComparisonInput With {.Symbols = "MSFT GOOG FB", .Target_Symbol = "MSFT"}
    Private ReadOnly c As MarketCondition

    Public Sub New()
        ' AAPL is seeded even though it is not in the default Symbols, so a test that adds it to
        ' the list finds its quote ready.
        For Each q In {("MSFT", 110D, 100D), ("GOOG", 190D, 200D), ("FB", 51D, 50D), ("AAPL", 99D, 100D)}
            With m.Applications.Data.Quote(q.Item1)
                .lastTrade = q.Item2 : .prevClose = q.Item3 : .IsDataReady = True
            End With
        Next
        Dim a As New PerformanceComparisonAddin
        ' c holds i itself, so each later change to i is what the next Run evaluates.
        c = New MarketCondition With {.ConditionType = MarketCondition.GetConditionType(a.AddinInfo.AddinType), .Addin = a.AddinInfo, .AddinSolution = a, .Input = i}
    End Sub

    Private Function Run() As QuoteSignalOutputItem
        Return CType(m.Applications.Conditions.GetConditionStatusDirect(c, Nothing, Nothing, New MarketConditonRequestArgument()).DataResult, QuoteSignalOutput).Data
    End Function

    <Fact>
    Public Sub ItComparesThePercentChangesSinceThePreviousClose()
        Assert.Equal(10.0, Run().Value)
        Assert.Equal(SignalOutputItem.EnumSignalType.Buy, Run().SignalType)
        i.Target_Symbol = "FB"
        ' FB's +2 is not the move the criterion picks, so the target holds.
        Assert.Equal(SignalOutputItem.EnumSignalType.Hold, Run().SignalType)
        i.Criteria = PerformanceComparisonInput.EnumCriteria.Worst
        ' Value is the picked symbol's change, GOOG's -5, not the target FB's +2.
        Assert.Equal(-5.0, Run().Value)
    End Sub

    ' Absolute_Worst is the smallest move either way: AAPL's -1 % (1) signals.
    <Fact>
    Public Sub AbsoluteWorstSignalsForANegativeTarget()
        i.Symbols = "MSFT GOOG FB AAPL" : i.Target_Symbol = "AAPL" : i.Criteria = PerformanceComparisonInput.EnumCriteria.Absolute_Worst
        Assert.Equal(SignalOutputItem.EnumSignalType.Buy, Run().SignalType)
    End Sub

End Class
