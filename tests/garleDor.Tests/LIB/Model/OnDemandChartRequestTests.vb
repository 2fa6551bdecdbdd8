Imports garleDor.Abstracts
Imports garleDor.Data
Imports Xunit

Namespace Model

    Public Class OnDemandChartRequestTests

        ' The chart hands DataApplication.GetChartData a copy of its request, and the engine asks
        ' about a copy of the pooled request whether its quote is custom-routed; a copy rebuilds
        ' the quote from the request's Symbol, so an on-demand chart must stay custom-routed.
        <Fact>
        Public Sub ACopiedOnDemandChartRequestStaysCustomRouted()
            Dim chart As New HistoricalQuoteDataRequest With {.Quote = New Quote("iqd.qdl.DB/SET&limit=100")}
            Dim engineCopy = CType(CType(chart.Copy, HistQuoteDataBaseRequest).Copy, HistQuoteDataBaseRequest)
            Assert.True(engineCopy.Quote.IsCustomRoutedQuote)
        End Sub

    End Class

End Namespace
