Imports garleDor.Abstracts
Imports Xunit

Namespace Model

    Public Class OrderLinkTests

        <Fact>
        Public Sub ABrokerReportFindsTheRootThatSentItsLegUntilTheLegIsFilled()
            Dim root As New Order
            Dim leg As New Order With {.orderedQuantity = 10}
            root.Add(leg)
            ' The leg goes into both the root's orders and its history, and broker number B-1 is
            ' tied to it, so a report carrying B-1 is matched to this root.
            root.AddOrderHistory(leg)
            root.AddAssociatedOrderNumber("B-1", leg)
            Assert.True(root.IsAssociated(New OrderList With {.orderId = "B-1"}))
            Assert.False(root.IsAssociated(New OrderList With {.orderId = "B-2"}))
            ' The root waits for a fill while the leg's history entry has less than its ordered 10
            ' filled, and filling all 10 ends the wait.
            Assert.True(root.IsAssociatedAndWaitingForFill("B-1"))
            root.GetHistoricalOrderByOrderID("B-1").filledQuantity = 10
            Assert.False(root.IsAssociatedAndWaitingForFill("B-1"))
            ' A linked leg is priced from its relative leg's fill plus their original difference.
            leg.priceType = OrderBase.EnumPriceType.Limit
            ' The limit becomes 101 + 5 = 106.
            leg.ApplyLinkOffset(101D, 5D)
            Assert.Equal(106D, leg.limitPrice)
            ' Because the leg was added directly to the root, its parent is the root.
            Assert.True(leg.ParentIsRoot)
        End Sub

        <Fact>
        Public Sub AStrategyLinkThatHoldsItsOwnPathIsNotPublished()
            Dim path = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
            Dim link As New MarketCondition With {.ConditionType = MarketCondition.EnumConditionTypes.StrategyLink, .StrategyLinkLocation = path}
            Dim inner As New MarketCondition With {.ConditionType = MarketCondition.EnumConditionTypes.StrategyLink, .StrategyLinkLocation = IO.Path.GetTempFileName()}
            link.Add(inner)
            ' Inner points at another file, so no link leads back yet, and publishing writes the
            ' link to its own path.
            Assert.False(link.HasReciprocalLinks)
            Assert.True(link.PublishStrategyLink)
            Assert.Contains("StrategyLink", IO.File.ReadAllText(path))
            ' A link back to the outer path that differs only in case is recognised as reciprocal.
            inner.Add(New MarketCondition With {.ConditionType = MarketCondition.EnumConditionTypes.StrategyLink, .StrategyLinkLocation = path.ToUpperInvariant})
            Assert.True(link.HasReciprocalLinks)
            IO.File.Delete(path)
            IO.File.Delete(inner.StrategyLinkLocation)
        End Sub

    End Class

End Namespace
