Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Data
Imports Xunit

Namespace Chart

    ''' <summary>The LIB parts the chart and the back-test screens rest on (the chart itself is WPF).</summary>
    Public Class ChartModelTests

        <Fact>
        Public Sub AnIndicatorSavedWithTheChartLayoutLoadsBack()
            ' Only Title, UniqueGUID and Visible are set, and all three must survive Save and the
            ' constructor that reads its result.
            Dim saved As New InputAndAddinReference(New AddinClassInfo With {.Title = "Moving Average", .UniqueGUID = "MA-1"}) With {.Visible = False}

            Dim loaded As New InputAndAddinReference(saved.Save())

            Assert.Equal("Moving Average", loaded.Addin.Title)
            Assert.Equal("MA-1", loaded.Addin.UniqueGUID)
            Assert.False(loaded.Visible)
        End Sub

        <Fact>
        Public Sub TheVolumeBarColourFollowsTheSignOfTheBarsNetMove()
            Dim up As New HistoricalDataPoint(#1/2/2015#, 50, 56, 49, 55, 1000)
            Dim down As New HistoricalDataPoint(#1/2/2015#, 50, 51, 44, 45, 1000)

            ' The up bar moves from 50 to 55, which is 5 as a price and 5/50 = 10 as a percent;
            ' the down bar's move from 50 to 45 gives -10.
            Assert.Equal(5.0, up.Price_Net(False))
            Assert.Equal(10.0, up.Price_Net(True), 6)
            Assert.Equal(-10.0, down.Price_Net(True), 6)
        End Sub

        <Fact>
        Public Sub AnOrderAlignedToAnAccountTakesItsIdAndBrokerAndKeepsItsNameWhenTheAccountHasNone()
            Dim o As New Order With {.accountID = "X", .BrokerID = "9", .AccountName = "PRACTICE"}

            ' The account is built with only an id and a broker id, so it has no name to give and
            ' the order keeps PRACTICE.
            o.AlignAccountInfo(New Account("P-1", "0"))

            Assert.Equal("P-1", o.accountID)
            Assert.Equal("0", o.BrokerID)
            Assert.Equal("PRACTICE", o.AccountName)
        End Sub

    End Class

End Namespace
