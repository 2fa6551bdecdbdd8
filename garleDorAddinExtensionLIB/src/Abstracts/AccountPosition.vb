Namespace Abstracts

    ''' <summary>
    ''' A position an account holds (kept under the account, like its orders): symbol, quantity,
    ''' side and what it cost; the price paid per share and the gain follow from the quote.
    ''' </summary>
    <Serializable()> Public Class AccountPosition
        Inherits AccountBase
        Implements Interfaces.IConvertToQuote, Interfaces.IRecaluteUsingCurrentQuote

        ''' <summary>Orders and positions are rows of their own, not of their account: the row is the item's ItemGUID.</summary>
        Public Overrides ReadOnly Property RowID As String
            Get
                Return ItemGUID
            End Get
        End Property

        Public Enum EnumLongShort
            [Long]
            [Short]
        End Enum

        Public Property Quote As New Quote
        Private _qty As Decimal
        ''' <summary>The quantity held; a change redraws the position's row in the views (its cost and gain follow it).</summary>
        Public Property qty As Decimal
            Get
                Return _qty
            End Get
            Set(value As Decimal)
                _qty = value
                NotifyChange(String.Empty)
            End Set
        End Property
        Public Property costBasis As Decimal
        Public Property longOrShort As EnumLongShort

        Public Sub New()
        End Sub

        Public Sub New(BrokerID As String)
            Me.BrokerID = BrokerID
        End Sub

        Public Function IsSameBroker(BrokerID As String) As Boolean
            Return CommonShared.StringEquals(Me.BrokerID, BrokerID)
        End Function

        Public Property symbol As String
            Get
                Return If(Quote Is Nothing, Nothing, Quote.symbol)
            End Get
            Set(value As String)
                If Quote Is Nothing Then Quote = New Quote
                Quote.symbol = value
            End Set
        End Property

        Private _PricePaid As Decimal?
        ''' <summary>The cost per share: as the broker reports it, else the cost basis over the quantity.</summary>
        Public Property PricePaid As Decimal
            Get
                If _PricePaid.HasValue Then Return _PricePaid.Value
                Return If(qty = 0, 0D, costBasis / Math.Abs(qty))
            End Get
            Set(value As Decimal)
                _PricePaid = value
            End Set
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

        ''' <summary>The unrealized gain in percent of the cost (25 = 25 %).</summary>
        Public ReadOnly Property Unrealized_PCT_Gain As Decimal
            Get
                Return If(costBasis = 0, 0D, UnrealizedGain / Math.Abs(costBasis) * 100)
            End Get
        End Property

        ''' <summary>The gain in percent of the cost.</summary>
        Public ReadOnly Property GainPCTN As Decimal
            Get
                Return If(costBasis = 0, 0D, Gain / Math.Abs(costBasis) * 100)
            End Get
        End Property

        Private _marketValue As Decimal
        ''' <summary>The value of the position as the broker reports it (or the practice revaluation sets it); a change redraws the row.</summary>
        Public Property marketValue As Decimal
            Get
                Return _marketValue
            End Get
            Set(value As Decimal)
                _marketValue = value
                NotifyChange(String.Empty)
            End Set
        End Property

        ''' <summary>The position's quote (the practice positions' revaluation, DataPoolManager.UpdatePracticeAccountCollection, reads it).</summary>
        Public Function ConvertToQuote() As Quote Implements Interfaces.IConvertToQuote.ConvertToQuote
            Return Quote
        End Function

        ''' <summary>The position's quote (the same object as Quote).</summary>
        Public ReadOnly Property InnerQuote As Quote
            Get
                Return Quote
            End Get
        End Property

        Public ReadOnly Property IsOption As Boolean
            Get
                Return Quote IsNot Nothing AndAlso Quote.IsOption
            End Get
        End Property

        Public Property callPut As OptionChainBase.EnumchainType
            Get
                Return If(Quote Is Nothing, Nothing, Quote.OptionType)
            End Get
            Set(value As OptionChainBase.EnumchainType)
                If Quote Is Nothing Then Quote = New Quote
                Quote.OptionType = value
            End Set
        End Property

        Public Property strikePrice As Decimal
            Get
                Return If(Quote Is Nothing, 0D, Quote.strikePrice)
            End Get
            Set(value As Decimal)
                If Quote Is Nothing Then Quote = New Quote
                Quote.strikePrice = value
            End Set
        End Property

        Public Property LongShort As EnumLongShort
            Get
                Return longOrShort
            End Get
            Set(value As EnumLongShort)
                longOrShort = value
            End Set
        End Property

        Public Sub SetLongShort(IsShort As Boolean)
            longOrShort = If(IsShort, EnumLongShort.Short, EnumLongShort.Long)
        End Sub

        Public Property description As String
            Get
                Return If(Quote Is Nothing, Nothing, Quote.symbolDesc)
            End Get
            Set(value As String)
                If Quote Is Nothing Then Quote = New Quote
                Quote.symbolDesc = value
            End Set
        End Property

        Public Property typeCode As Quote.EnumType
            Get
                Return If(Quote Is Nothing, Nothing, Quote.type)
            End Get
            Set(value As Quote.EnumType)
                If Quote Is Nothing Then Quote = New Quote
                Quote.type = value
            End Set
        End Property

        ''' <summary>The position's symbol (an option's OCC symbol).</summary>
        Public Function GetQuoteAsSymbol() As String
            Return symbol
        End Function

        Public Function GetCostBasisMartketValue() As Decimal
            Return costBasis
        End Function

        ''' <summary>Adds a change of the position (a fill): its quantity, cost and value.</summary>
        Public Sub Append(e As AccountPosition)
            qty += e.qty
            costBasis += e.costBasis
            marketValue += e.marketValue
        End Sub

        ''' <summary>Takes the current quote and values the position at its last trade.</summary>
        Public Sub RecaluteUsingCurrentQuote(q As Quote) Implements Interfaces.IRecaluteUsingCurrentQuote.RecaluteUsingCurrentQuote
            If q Is Nothing Then Exit Sub
            Quote = q
            marketValue = q.lastTrade * Math.Abs(qty) * If(q.Multiplier = 0, 1D, q.Multiplier)
        End Sub

        Public Sub SetOptionExpirationDate(d As DateTime?)
            If Quote Is Nothing Then Quote = New Quote
            Quote.SetExpiration(d)
        End Sub

        ''' <summary>An order that opens this position: buy for a long, sell short for a short, the position's quantity.</summary>
        Public Function ConvertToOrder() As Order
            Return New Order With {.accountID = accountID, .BrokerID = BrokerID, .Quote = Quote, .orderedQuantity = Math.Abs(qty),
                                   .orderAction = If(longOrShort = EnumLongShort.Short, OrderBase.enumOrderAction.SellShort, OrderBase.enumOrderAction.Buy)}
        End Function

    End Class

End Namespace
