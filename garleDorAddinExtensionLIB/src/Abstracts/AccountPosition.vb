Namespace Abstracts

    ''' <summary>
    ''' A position an account holds: symbol, quantity, side and what it cost; the price paid per
    ''' share and the gain follow from the quote.
    ''' </summary>
    <Serializable()> Public Class AccountPosition
        Inherits AccountSuperBase

        Public Enum EnumLongShort
            [Long]
            [Short]
        End Enum

        Public Property Quote As New Quote
        Public Property qty As Decimal
        Public Property costBasis As Decimal
        Public Property longOrShort As EnumLongShort

        Public Sub New()
        End Sub

        Public Sub New(BrokerID As String)
            Me.BrokerID = BrokerID
        End Sub

        Public Property symbol As String
            Get
                Return If(Quote Is Nothing, Nothing, Quote.symbol)
            End Get
            Set(value As String)
                If Quote Is Nothing Then Quote = New Quote
                Quote.symbol = value
            End Set
        End Property

        ''' <summary>The cost per share.</summary>
        Public ReadOnly Property PricePaid As Decimal
            Get
                Return If(qty = 0, 0D, costBasis / Math.Abs(qty))
            End Get
        End Property

        ''' <summary>The gain at the last trade: value less cost, reversed for a short position.</summary>
        Public ReadOnly Property UnrealizedGain As Decimal
            Get
                If Quote Is Nothing OrElse Quote.lastTrade = 0 OrElse qty = 0 Then Return 0D
                Dim g = Quote.lastTrade * Math.Abs(qty) * If(Quote.Multiplier = 0, 1D, Quote.Multiplier) - costBasis
                Return If(longOrShort = EnumLongShort.Short, -g, g)
            End Get
        End Property

        Public ReadOnly Property Gain As Decimal
            Get
                Return UnrealizedGain
            End Get
        End Property

        ''' <summary>An order that opens this position: buy for a long, sell short for a short, the position's quantity.</summary>
        Public Function ConvertToOrder() As Order
            Return New Order With {.accountID = accountID, .BrokerID = BrokerID, .Quote = Quote, .orderedQuantity = Math.Abs(qty),
                                   .orderAction = If(longOrShort = EnumLongShort.Short, OrderBase.enumOrderAction.SellShort, OrderBase.enumOrderAction.Buy)}
        End Function

    End Class

End Namespace
