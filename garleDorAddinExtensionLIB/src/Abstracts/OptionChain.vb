Namespace Abstracts

    ''' <summary>One strike of an option chain: underlier symbol, strike and expiration.</summary>
    <Serializable()> Public Class OptionChain
        Inherits OptionChainBase

        Public Property symbol As String
        Public Property strikePrice As Decimal
        Public Property expirationYear As Integer
        Public Property expirationMonth As Integer
        Public Property expirationDay As Integer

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
