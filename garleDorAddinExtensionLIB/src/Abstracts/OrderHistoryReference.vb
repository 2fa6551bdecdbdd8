Namespace Abstracts

    ''' <summary>
    ''' One execution report kept in an order's history: the leg's side, status, quantities and
    ''' price when the broker reported it.
    ''' </summary>
    <Serializable()> Public Class OrderHistoryReference
        Inherits OrderBase

        Public Sub New()
        End Sub

        ''' <summary>A history entry taken from an order list row.</summary>
        Public Sub New(e As OrderList)
            If e Is Nothing Then Exit Sub
            accountID = e.accountID
            Quote = e.Quote
            orderId = e.orderId
            clientOrderId = e.clientOrderId
            orderAction = e.orderAction
            orderStatus = e.orderStatus
            priceType = e.priceType
            orderedQuantity = e.orderedQuantity
            filledQuantity = e.filledQuantity
            executedPrice = e.executedPrice
            orderPlacedTime = e.orderPlacedTime
            orderExecutedTime = e.orderExecutedTime
        End Sub

    End Class

End Namespace
