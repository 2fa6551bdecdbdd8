Imports garleDor.Abstracts
Imports Xunit

' Rules the condition engine (ConditionApplication, FormulasApplication) runs on a condition node.
Public Class ConditionRulesTests
    <Fact>
    Public Sub NumbersAndNewsRanksAreComparedWithTheConditionsValues()
        ' Between accepts 15 because it lies from Value1 10 to Value2 20, and rejects 25 because
        ' it is above Value2.
        Dim range As New MarketCondition With {.[Operator] = CommonShared.EnumOperatorTypes.Between, .Value1 = "10", .Value2 = "20"}
        Assert.True(range.CompareNumbers(15D))
        Assert.False(range.CompareNumbers(25D))
        ' Without a Value2 the range has no upper end, so Between fails even for 15, which passed
        ' a moment ago.
        range.Value2 = Nothing
        Assert.False(range.CompareNumbers(15D))

        ' A NewsLastFound condition compares the news source's Rank against Value1, so
        ' Greater_Than 0 is met by rank 2 and not by rank -1.
        Dim news As New MarketCondition With {.ConditionType = MarketCondition.EnumConditionTypes.NewsLastFound, .[Operator] = CommonShared.EnumOperatorTypes.Greater_Than, .Value1 = "0"}
        Assert.True(news.GetConditionStatus(New NewsSource With {.Title = "Feed", .Rank = 2D}).Valid)
        Assert.False(news.GetConditionStatus(New NewsSource With {.Title = "Feed", .Rank = -1D}).Valid)
    End Sub

    <Fact>
    Public Sub AFormulaOrNewsConditionIsRunWithItsGroup()
        ' GetConditionStatus runs only the children that test something.
        Dim group As New MarketCondition
        ' The group counts as having real conditions because a formula child that carries a
        ' formula text is enough.
        group.Add(New MarketCondition With {.ConditionType = MarketCondition.EnumConditionTypes.FormulaConditionType, .Formula = New MarketConditionFormula With {.Formula = "1+1"}})
        Assert.True(group.HasRealConditions)
        ' A news condition that holds a News source counts on its own, without any children.
        Assert.True(New MarketCondition With {.ConditionType = MarketCondition.EnumConditionTypes.NewsLastFound, .News = New NewsSource}.HasRealConditions)
        ' A formula-type node with no Formula object tests nothing, so it does not count.
        Assert.False(New MarketCondition With {.ConditionType = MarketCondition.EnumConditionTypes.FormulaConditionType}.HasRealConditions)
    End Sub

    <Fact>
    Public Sub APassingNodeThatDisablesItsSiblingsDecidesItsGroupAlone()
        Dim group As New MarketCondition
        Dim first As New MarketCondition, decider As New MarketCondition With {.ConditionValidateBehavior = MarketCondition.EnumValidationBehavior.Parent_Disable_Sibling}, last As New MarketCondition
        group.Add(first) : group.Add(decider) : group.Add(last)
        ' These are the operator and result pairs gathered from the group's children so far; the
        ' rule may rewrite this list.
        Dim results As New List(Of KeyValuePair(Of CommonShared.EnumBooleanOperatorTypes, Boolean)) From {
            New KeyValuePair(Of CommonShared.EnumBooleanOperatorTypes, Boolean)(CommonShared.EnumBooleanOperatorTypes.And, False),
            New KeyValuePair(Of CommonShared.EnumBooleanOperatorTypes, Boolean)(CommonShared.EnumBooleanOperatorTypes.Or, True)}

        ' A status holding an error stands for a decider that did not pass.
        Dim failed As New MarketConditionStatus
        failed.AddError("not met")
        ' A failing decider changes nothing: its siblings stay enabled and both gathered results
        ' are kept.
        decider.ApplyDisableSiblingBehaviorRule(group.Items, failed, results)
        Assert.True(first.IsEnabled)
        Assert.Equal(2, results.Count)

        ' An empty status passes, so the decider disables every sibling, stays enabled itself and
        ' cuts the results down to one Or entry.
        decider.ApplyDisableSiblingBehaviorRule(group.Items, New MarketConditionStatus, results)
        Assert.False(first.IsEnabled)
        Assert.False(last.IsEnabled)
        Assert.True(decider.IsEnabled)
        Assert.Equal(CommonShared.EnumBooleanOperatorTypes.Or, results.Single.Key)
    End Sub

    <Fact>
    Public Sub AnAlertKeepsItsConditionTreeInItsStore()
        Dim alert As New AlertItem With {.Title = "Gap"}
        alert.MarketConditions.Add(New MarketCondition With {.Title = "Above 10", .ConditionType = MarketCondition.EnumConditionTypes.QuoteAbove, .Value1 = "10"})
        Dim back As New AlertItem
        ' Save and Load copy the whole alert, including its condition tree with each node's title
        ' and type.
        back.Load(alert.Save)
        Assert.True(back.MarketConditions.HasConditions)
        Assert.Equal("Above 10", back.MarketConditions.Items.Single.Title)
        ' The alert's e-mail text names its conditions by title.
        Assert.Contains("Above 10", back.GetEmailMessage)
    End Sub

    <Fact>
    Public Sub AStrategyLinkTakesItsFilesChildrenAgainOnlyOnceTheFileChanged()
        ' A unique temporary file name keeps parallel runs apart, and the Finally block removes
        ' the file even when an assertion fails.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N") & ".xml")
        Try
            Dim published As New MarketCondition With {.ConditionType = MarketCondition.EnumConditionTypes.StrategyLink, .StrategyLinkLocation = path}
            published.Add(New MarketCondition With {.Title = "Child A"})
            ' Publishing writes the link's children to StrategyLinkLocation and returns True.
            Assert.True(published.PublishStrategyLink())

            Dim root As New MarketCondition
            Dim link As New MarketCondition With {.ConditionType = MarketCondition.EnumConditionTypes.StrategyLink, .StrategyLinkLocation = path}
            root.Add(link)
            ' The first update loads the file's children into the empty link and makes the link
            ' their Parent.
            root.UpdateStrategyLinkOnceOnlyIfRequired()
            Assert.Equal("Child A", link.Items.Single.Title)
            Assert.Same(link, link.Items.Single.Parent)

            link.Items.Single.Title = "Edited here"
            ' The file has not changed since the last load, so the once-only update keeps the
            ' child edited in memory.
            root.UpdateStrategyLinkOnceOnlyIfRequired()
            Assert.Equal("Edited here", link.Items.Single.Title)

            ' UpdateStrategyLinks reloads regardless of changes, so the file's title replaces the
            ' edit.
            root.UpdateStrategyLinks()
            Assert.Equal("Child A", link.Items.Single.Title)
        Finally
            IO.File.Delete(path)
        End Try
    End Sub
End Class
