Imports garleDor.Abstracts
Imports Xunit

Namespace UI

    ''' <summary>The validation the condition selector and the condition dialog show for a condition tree.</summary>
    Public Class ConditionValidationTests

        <Fact>
        Public Sub DeepValidationCollectsTheEnabledChildrensProblems()
            Dim root As New MarketCondition With {.Title = "Root", .ConditionType = MarketCondition.EnumConditionTypes.All_Children}
            Dim price As New MarketCondition With {.Title = "Price", .ConditionType = MarketCondition.EnumConditionTypes.QuoteAbove}
            Dim off As New MarketCondition With {.Title = "Off", .ConditionType = MarketCondition.EnumConditionTypes.RunScript, .IsEnabled = False}
            root.Add(price)
            root.Add(off)

            ' IsValid(False) checks the root alone, which passes. IsValid(True) also checks
            ' children, and the QuoteAbove child without a Value1 fails.
            Assert.True(root.IsValid(False))
            Assert.False(root.IsValid(True))
            ' Only the enabled price child adds an error; the disabled child adds none.
            Assert.Single(root.Errors)

            price.Value1 = "10.5"
            ' Once Value1 holds a number, the parameterless IsValid passes for the whole tree.
            Assert.True(root.IsValid())
            ' A Data_Mining condition with nothing else set fails even on its own.
            Assert.False(New MarketCondition With {.ConditionType = MarketCondition.EnumConditionTypes.Data_Mining}.IsValid(False))
        End Sub

        <Fact>
        Public Sub AStrategyLinkBackToAFileAboveItIsInvalid()
            Dim outer As New MarketCondition With {.Title = "Outer", .ConditionType = MarketCondition.EnumConditionTypes.StrategyLink, .StrategyLinkLocation = "a.ids"}
            ' Link locations are compared without regard to case, so "A.IDS" under "a.ids" counts
            ' as a link back to the file above.
            Dim inner As New MarketCondition With {.Title = "Inner", .ConditionType = MarketCondition.EnumConditionTypes.StrategyLink, .StrategyLinkLocation = "A.IDS"}
            outer.Add(inner)
            Assert.False(outer.IsValid(False))
            inner.StrategyLinkLocation = "b.ids"
            ' Pointing at a different file makes the tree valid, even with deep checking.
            Assert.True(outer.IsValid(True))
        End Sub

    End Class

End Namespace
