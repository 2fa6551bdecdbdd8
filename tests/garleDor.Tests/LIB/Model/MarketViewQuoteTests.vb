Imports garleDor.Abstracts
Imports Xunit

Namespace Model

    Public Class MarketViewQuoteTests

        ' The market view loads each ETF element of Market_View.xml as a QuotePlus; the pool then
        ' copies each provider quote into it (CopyFrom), and the row binds Description,
        ' change_marker (its colour) and spot.
        <Fact>
        Public Sub AMarketViewRowFollowsItsQuote()
            Dim row As New QuotePlus(XElement.Parse("<ETF symbol=""SPY"" Title=""SPDR S&amp;P 500 ETF Trust"" Description=""S&amp;P 500"" />"))
            Dim changed As New List(Of String)
            AddHandler row.PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)
            row.CopyFrom(New Quote("SPY") With {.lastTrade = 98.5D, .prevClose = 100D})
            Assert.Equal("S&P 500", row.Description)
            Assert.Equal(98.5D, row.spot)
            Assert.Equal(-1.5D, row.change_marker)
            Assert.Contains("spot", changed)
            Assert.Contains("change_marker", changed)
        End Sub

        ' OnDemandDataView links a chart to New Quote(symbol) of its "iqd.<add-in>.<input>" symbol;
        ' the engine sends custom-routed quotes to the on-demand add-ins, not the broker.
        <Fact>
        Public Sub AnOnDemandSymbolIsCustomRouted()
            Assert.True(New Quote("iqd.qdl.DB/SET&limit=100&cc=4").IsCustomRoutedQuote)
            Dim q As New Quote
            q.SetFromSymbol("IQD.qdl.DB/SET")
            Assert.True(q.IsCustomRoutedQuote)
            Assert.False(New Quote("IQDX").IsCustomRoutedQuote)
        End Sub

    End Class

End Namespace
