Namespace Abstracts

    ''' <summary>An account's balances as its broker reports them.</summary>
    <Serializable()> Public Class AccountBalance
        Inherits AccountSuperBase

        ''' <summary>
        ''' Cash is 0 and Margin is 1. The names stock_margin and cash_account share those values,
        ''' so either spelling of a broker's type parses to the same balance type. Turning a value
        ''' back into text may give either of its names.
        ''' </summary>
        Public Enum EnumAccountBalanceType
            Cash
            Margin
            stock_margin = Margin
            cash_account = Cash
        End Enum

        ''' <summary>
        ''' None is 0, so a balance whose option level is never set reads as None.
        ''' </summary>
        Public Enum EnumOptionLevel
            None
            Buyer
        End Enum

        ''' <summary>
        ''' Defaults to Cash, the member with value 0.
        ''' </summary>
        Public Property AccountBalanceType As EnumAccountBalanceType
        Public Property optionLevel As EnumOptionLevel
        ''' <summary>
        ''' The amounts are the broker's figures, stored as given. They stay 0 when the broker does
        ''' not report them.
        ''' </summary>
        Public Property netAccountValue As Decimal
        Public Property cashBalance As Decimal
        Public Property cashAvailableForInvestment As Decimal
        Public Property cashAvailableForWithdrawal As Decimal
        Public Property maxAvailableForWithdrawal As Decimal
        Public Property marginBalance As Decimal
        Public Property marginEquity As Decimal
        Public Property dtBalance As Decimal
        Public Property fedCall As Decimal
        Public Property totalLongValue As Decimal
        Public Property totalShortValue As Decimal
        Public Property totalSecuritiesMktValue As Decimal
        Public Property netCash As Decimal
        Public Property marginableSecurities As Decimal

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Sets only the broker. The accountID that AccountSuperBase holds stays Nothing until it
        ''' is assigned.
        ''' </summary>
        Public Sub New(BrokerID As String)
            Me.BrokerID = BrokerID
        End Sub

    End Class

End Namespace
