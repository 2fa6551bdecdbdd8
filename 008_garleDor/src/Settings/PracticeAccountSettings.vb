' Holds the editable settings of the simulated practice account and does its cash and fee
' arithmetic. AccountSize is both a setting and live state: CreditDebutAccount and its option and
' equity wrappers change it after each simulated trade. ConvertToAccountBalance,
' GetTotalPurchasingPower and GetAllPracticeAccounts read it back to build account records. Margin
' figures come from GetTotalPurchasingPower, which combines AccountSize, UseMargin and
' MarginLeverage. EndEdit raises OnEndEdit so listeners learn when an edit has finished.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Imports garleDor.Abstracts
Imports garleDor.Abstracts.Account
Imports garleDor.Abstracts.AccountSuperBase

Namespace Settings

    ''' <summary>
    ''' Serializable and Bindable so the group can be stored and bound. The Display attribute on
    ''' each property gives its label and description, and Range gives its allowed bounds.
    ''' </summary>
    <Serializable(), Bindable(True)> Public NotInheritable Class PracticeAccountSettings
        Inherits ConfigSetting
        Implements IEditableObject

#Region "       MEMBERS"
        ' Broker Connections Settings
        <Display(Name:="Auto Clean Up Stale Orders", Description:="Specifies practice orders will automatically be removed after 24 hours")>
        Public Property Auto_Clean_Up_Stale_Orders As Boolean
        <Display(Name:="Practice Order is Stale After X Hours", Description:="Amount time in hours that specifies a stale hours.")>
        Public Property Practice_Order_is_Stale_After_X_Hours As Single = 24
        <Display(Name:="Use Limit Book Behavior", Description:="Specifies the practice order placement to also include limit book depth behavior when determining if limit order has met book stack conditions( FIFO behavior ).")>
        Public Property Use_Limit_Book_Behavior As Boolean
        <Display(Name:="Cash Balance", Description:="Total amount of cash in the practice account.")>
        <Range(2500, 1000000)>
        Public Property AccountSize As Single = 30000
        <Display(Name:="Use Margin Account", Description:="Specifies the account will use borrowed funds to fund account trades.")>
        Public Property UseMargin As Boolean = True
        <Display(Name:="Margin Leverage", Description:="Cash account multiplier.")>
        <Range(2, 6)>
        Public Property MarginLeverage As Integer = 4
        <Display(Name:="Cost Per Trade", Description:="The amount your broker charges per trade.")>
        <Range(0, 100)>
        Public Property PerTradeCost As Single = 9.99
        <Display(Name:="Cost Per Option Contract", Description:="The amount your broker charges per options contract.")>
        <Range(0, 100)>
        Public Property PerContractCost As Single = 0.99
#End Region


#Region "        Conversions"
        ''' <summary>
        ''' Builds a new AccountBalance from the current settings. Net value, net cash and cash for
        ''' investment all start at AccountSize, and withdrawal figures are fixed at 0. With margin
        ''' on, marginBalance and marginableSecurities take the purchasing power: AccountSize 30000
        ''' with leverage 4 gives 120000.
        ''' </summary>
        Public Function ConvertToAccountBalance() As AccountBalance

            Dim abal As New AccountBalance

            With abal
                .accountID = New Account().GetPracticeAccountID
                .netAccountValue = AccountSize
                .netCash = AccountSize
                .cashAvailableForWithdrawal = 0
                .cashAvailableForInvestment = AccountSize
                ' Cash and Buyer are the defaults. The margin branch below overrides only the
                ' balance type and leaves the option level at Buyer.
                .AccountBalanceType = AccountBalance.EnumAccountBalanceType.Cash
                .optionLevel = AccountBalance.EnumOptionLevel.Buyer
                If UseMargin Then
                    .AccountBalanceType = AccountBalance.EnumAccountBalanceType.Margin
                    .marginBalance = GetTotalPurchasingPower()
                    .marginEquity = AccountSize
                    .marginableSecurities = GetTotalPurchasingPower()
                End If
                .maxAvailableForWithdrawal = 0
                .BrokerID = "0"
            End With

            Return abal

        End Function
#End Region

#Region "       Trading Logic Support"

        ''' <summary>
        ''' Option trades pay the flat PerTradeCost plus PerContractCost for every lot.
        ''' </summary>
        Public Sub CreditDebutAccountAfterOptionTrade(ByVal BaseCost As Single, ByVal Lots As Integer, ByVal AddToAccount As Boolean)
            CreditDebutAccount(BaseCost, Lots, True, True, AddToAccount)
        End Sub

        ''' <summary>
        ''' Equity trades pay only the flat PerTradeCost, with no per-lot fee.
        ''' </summary>
        Public Sub CreditDebutAccountAfterEquityTrade(ByVal BaseCost As Single, ByVal Lots As Integer, ByVal AddToAccount As Boolean)
            CreditDebutAccount(BaseCost, Lots, True, False, AddToAccount)
        End Sub

        Public Sub CreditDebutAccount(ByVal BaseCost As Single, ByVal Lots As Integer, ByVal addTradeCost As Boolean, ByVal addOptionCost As Boolean, ByVal AddToAccount As Boolean)
            Dim Direction As Integer = If(AddToAccount, 1, -1)
            ' Only the trade value takes the sign of Direction; fees are always deducted. Example: option debit of
            ' BaseCost 2.5 and 10 lots gives -25 - 9.99 - 9.9 = -44.89. A credit of the same
            ' trade adds 25 - 9.99 - 9.9 = 5.11.
            _AccountSize += ((BaseCost * Lots) * Direction) - If(addTradeCost, PerTradeCost, 0.0F) - If(addOptionCost, PerContractCost * Lots, 0.0F)
        End Sub

        ''' <summary>
        ''' Returns buying power from the current balance. Below 25000 the balance comes back
        ''' unchanged even with margin on, so 20000 stays 20000. From 25000 up, margin multiplies
        ''' the balance by MarginLeverage (30000 × 4 = 120000), and a cash account returns the
        ''' balance itself.
        ''' </summary>
        Public Function GetTotalPurchasingPower() As Single

            Dim account As Single = 0
            If AccountSize < 25000 Then Return _AccountSize

            If UseMargin Then
                account = _MarginLeverage * _AccountSize
            Else
                account = _AccountSize
            End If

            Return account

        End Function

        ''' <summary>
        ''' Produces one Account for each index from 0 to GetTotalAccounts() - 1, five entries in
        ''' all, each with its ID from AccountBase.GetPracticeAccountIDShared(index). Every entry
        ''' reports the same balance and margin label, because all of them read the single
        ''' AccountSize.
        ''' </summary>
        Public Function GetAllPracticeAccounts() As List(Of Account)

            Dim anAccount As New Account
            Dim accounts As New List(Of Account)

            For index = 0 To GetTotalAccounts() - 1
                anAccount = New Account
                With anAccount
                    .accountID = AccountBase.GetPracticeAccountIDShared(index)
                    .accountDesc = "Practice"
                    .marginLevel = If(UseMargin, "Margin", "CASH")
                    ' The balance is stored as text, formatted by CStr under the current culture.
                    .netAccountValue = CStr(_AccountSize)
                    .BrokerID = "0"
                    .TradingContextType = EnumTradingContextType.Practice
                End With
                accounts.Add(anAccount)
            Next
            Return accounts

        End Function

#End Region


#Region "        Interface"
        Public Event OnEndEdit()

        ''' <summary>
        ''' BeginEdit and CancelEdit keep no copy of the values, so cancelling leaves changes in
        ''' place; only EndEdit has an effect.
        ''' </summary>
        Public Sub BeginEdit() Implements IEditableObject.BeginEdit

        End Sub
        Public Sub CancelEdit() Implements IEditableObject.CancelEdit

        End Sub
        Public Sub EndEdit() Implements IEditableObject.EndEdit
            RaiseEvent OnEndEdit()
        End Sub
#End Region

#Region "        Utility Functions"
        ''' <summary>
        ''' Fixed count that sets how many entries GetAllPracticeAccounts returns.
        ''' </summary>
        Public Function GetTotalAccounts() As Integer
            Return 5
        End Function
#End Region


    End Class

End Namespace
