Namespace Abstracts

    ''' <summary>One strike of an option chain: underlier symbol, strike and expiration.</summary>
    <Serializable()> Public Class OptionChain
        Inherits OptionChainBase

        Public Property symbol As String
        Public Property strikePrice As Decimal
        Public Property expirationYear As Integer
        Public Property expirationMonth As Integer
        Public Property expirationDay As Integer
        Public Property lastTrade As Decimal
        Public Property bid As Decimal
        Public Property ask As Decimal
        Public Property prevClose As Decimal
        Public Property totalVolume As Long
        Public Property openInterest As Long

        Public Function GetExpiration() As DateTime
            If expirationYear = 0 Then Return Nothing
            Return New DateTime(expirationYear, expirationMonth, expirationDay)
        End Function

        ''' <summary>The option of this row as a quote (OCC symbol, underlier, strike, side, expiration, prices).</summary>
        Public Function ConvertToQuote() As Quote
            Dim q As New Quote With {.type = Quote.EnumType.Option, .optionUnderlier = symbol, .strikePrice = strikePrice, .OptionType = OptionType,
                                     .lastTrade = lastTrade, .bid = bid, .ask = ask, .prevClose = prevClose, .volume = totalVolume}
            q.SetExpiration(If(expirationYear = 0, CType(Nothing, DateTime?), GetExpiration()))
            q.symbol = q.ToOptionSymbology
            Return q
        End Function

        Public Sub SetExpiration(d As DateTime)
            expirationYear = d.Year
            expirationMonth = d.Month
            expirationDay = d.Day
        End Sub

        ''' <summary>Whether this row belongs to the chain of symbol expiring on Expiration.</summary>
        Public Function IsMatch(symbol As String, Expiration As DateTime) As Boolean
            Return CommonShared.StringEquals(Me.symbol, symbol) AndAlso expirationYear = Expiration.Year AndAlso expirationMonth = Expiration.Month AndAlso expirationDay = Expiration.Day
        End Function

    End Class

End Namespace
