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

        ''' <summary>The option's strike, kept on the row's quote.</summary>
        Public Property strikePrice As Decimal
            Get
                Return If(Quote Is Nothing, 0D, Quote.strikePrice)
            End Get
            Set(value As Decimal)
                If Quote Is Nothing Then Quote = New Quote
                Quote.strikePrice = value
            End Set
        End Property

        ''' <summary>The option's expiration, kept on the row's quote.</summary>
        Public Property ExpirationDate As DateTime
            Get
                Return If(Quote Is Nothing, Nothing, Quote.GetExpiration)
            End Get
            Set(value As DateTime)
                If Quote Is Nothing Then Quote = New Quote
                Quote.SetExpiration(If(value = Nothing, CType(Nothing, DateTime?), value))
            End Set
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
