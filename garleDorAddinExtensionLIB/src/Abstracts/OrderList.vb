Namespace Abstracts

    ''' <summary>
    ''' A row of an account's order list as the broker (or the practice account) reports it:
    ''' what was ordered and what executed, at what price and when.
    ''' </summary>
    <Serializable()> Public Class OrderList
        Inherits OrderBase

        Public Property BatchID As String
        Public Property ProcessedQuantityComplete As Boolean

        ''' <summary>The underlying symbol: the option's underlier, else the symbol.</summary>
        Public ReadOnly Property symbol_root As String
            Get
                If Quote IsNot Nothing AndAlso Not String.IsNullOrEmpty(Quote.optionUnderlier) Then Return Quote.optionUnderlier
                Return symbol
            End Get
        End Property

        Public Function GetBuySellTitle() As String
            Return orderAction.ToString.Replace("_", " ")
        End Function

        ''' <summary>An order with this row's account, symbol, side, price type, prices and quantity.</summary>
        Public Function ConvertToOrder() As Order
            Return New Order With {.accountID = accountID, .BrokerID = BrokerID, .Quote = Quote, .orderAction = orderAction,
                                   .priceType = priceType, .limitPrice = limitPrice, .stopPrice = stopPrice, .orderTerm = orderTerm,
                                   .orderedQuantity = orderedQuantity, .orderId = orderId, .clientOrderId = clientOrderId,
                                   .orderStatus = orderStatus, .executedPrice = executedPrice, .filledQuantity = filledQuantity,
                                   .orderPlacedTime = orderPlacedTime, .orderExecutedTime = orderExecutedTime, .Flag = Flag}
        End Function

    End Class

End Namespace
