Imports garleDor.Abstracts
Imports Xunit

' A trade plan's calculator sizes the position as risk dollars over the entry price. Large funds
' at a penny price come to more units than an Integer holds; the count, and the loss built from
' it, stay whole.
Public Class TradeCalculatorTests
    <Fact>
    Public Sub LargeFundsAtAPennyPriceGiveTheFullUnitCountAndLoss()
        Dim plan As New TradePlan
        With plan.TradeCalc
            .LimitRiskAt10PCT = False
            .TotalFunds = 100000000D
            .RiskPCT = 25D
            .PriceEntry = 0.01D
            .PriceStop = 0.009D
            ' 25,000,000 at risk / 0.01 = 2,500,000,000 units, losing 0.001 each at the stop.
            Assert.Equal(2500000000L, .GetShares())
            Assert.Equal(-2500000D, .GetLoss())
        End With
    End Sub
End Class
