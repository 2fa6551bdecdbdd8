Namespace Abstracts

    ''' <summary>An account's trading of the day: market value at the start and now, number of buys and sells.</summary>
    <Serializable()> Public Class IntradayDetails
        Inherits BaseAbstract

        Public Property InitialMarketValue As Decimal
        Public Property IntradayMarketValue As Decimal
        Public Property CurrentMarketValue As Decimal
        Public Property Buys As Integer
        Public Property Sells As Integer

        ''' <summary>Whether the account's net value moved since these details were last worked out.</summary>
        Public Function RequiresUpdate(a As AccountBalance) As Boolean
            Return a IsNot Nothing AndAlso a.netAccountValue <> CurrentMarketValue
        End Function

    End Class

End Namespace
