Namespace Abstracts

    ''' <summary>One strike of an option chain: underlier symbol, strike and expiration.</summary>
    <Serializable()> Public Class OptionChain
        Inherits OptionChainBase

        Public Property strikePrice As Decimal
        Public Property lastTrade As Decimal
        Public Property bid As Decimal
        Public Property ask As Decimal
        Public Property prevClose As Decimal
        Public Property totalVolume As Long
        Public Property openInterest As Long

        ''' <summary>The option of this row as a quote (OCC symbol, underlier, strike, side, expiration, prices).</summary>
        Public Function ConvertToQuote() As Quote
            Dim q As New Quote With {.type = Quote.EnumType.Option, .optionUnderlier = symbol, .strikePrice = strikePrice, .OptionType = OptionType,
                                     .lastTrade = lastTrade, .bid = bid, .ask = ask, .prevClose = prevClose, .volume = totalVolume, .openInterest = openInterest}
            q.SetExpiration(If(expirationYear = 0, CType(Nothing, DateTime?), GetExpiration()))
            q.symbol = q.ToOptionSymbology
            Return q
        End Function

        ''' <summary>Whether this row belongs to the chain of symbol expiring on Expiration.</summary>
        Public Function IsMatch(symbol As String, Expiration As DateTime) As Boolean
            Return CommonShared.StringEquals(Me.symbol, symbol) AndAlso expirationYear = Expiration.Year AndAlso expirationMonth = Expiration.Month AndAlso expirationDay = Expiration.Day
        End Function

    End Class

End Namespace
