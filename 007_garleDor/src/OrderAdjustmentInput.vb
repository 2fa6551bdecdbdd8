' Serializable input form for OrderAdjustment. Each adjustable aspect of an order (symbol,
' account, quantity, order action, order term) pairs an Apply_ flag with the value to use.
' OrderAdjustment.GetData reads Apply_Quantity, Conversion_Type, Convert_Using, orderedQuantity
' and Symbol to build the adjusted order. Form attributes group the fields under separators, hide
' the bar Interval and Time_Span, and mark Conversion_Type as a display trigger. When the trigger
' changes, GetDataFormDisplayRules decides whether Convert_Using is shown.
#Region " Imports "

Imports System.ComponentModel.DataAnnotations
Imports garleDor.Addin
Imports garleDor.Abstracts
Imports garleDor.Attributes
Imports garleDor.Interfaces
Imports garleDor.Rules
Imports garleDor.Data

#End Region

#Region " Input "

<Serializable()>
Public Class OrderAdjustmentInput
    Inherits StrategyUtilityInput
    Implements ICreateCustomDataFormList, IGenerateDataFormDisplayRules

#Region " Private "

    ''' <summary>
    ''' Current_Leg is the only member, and it is also the zero value that an unset _Target holds.
    ''' </summary>
    Enum EnumTargetOrder
        Current_Leg
    End Enum

#End Region

#Region " Target "

    Private _Target As EnumTargetOrder
    <FormSeparatorAttribute("Target")>
    Public Property Target As EnumTargetOrder
        Get
            Return _Target
        End Get
        Set(value As EnumTargetOrder)
            _Target = value
        End Set
    End Property

#End Region

#Region " Symbol "

    ''' <summary>
    ''' Apply_ flags mark which values are meant to take effect on the order. GetData checks
    ''' Apply_Quantity before doing any dollar conversion.
    ''' </summary>
    Private _Apply_Symbol As Boolean
    <FormSeparatorAttribute("Symbol")>
    Public Property Apply_Symbol As Boolean
        Get
            Return _Apply_Symbol
        End Get
        Set(value As Boolean)
            _Apply_Symbol = value
        End Set
    End Property

    Private _Symbol As String
    ''' <summary>
    ''' GetData passes this symbol to the quote lookup when converting a dollar amount.
    ''' </summary>
    Public Overrides Property Symbol As String
        Get
            Return _Symbol
        End Get
        Set(value As String)
            _Symbol = value
        End Set
    End Property

#End Region

#Region " Account "

    Private _Apply_Account As Boolean
    <FormSeparatorAttribute("Account")>
    Public Property Apply_Account As Boolean
        Get
            Return _Apply_Account
        End Get
        Set(value As Boolean)
            _Apply_Account = value
        End Set
    End Property
    Private _AccountID As String
    <Display(Name:="Account ID")>
    <DisplayAsAccountList()>
    Public Property AccountID As String
        Get
            Return _AccountID
        End Get
        Set(value As String)
            _AccountID = value
        End Set
    End Property

#End Region

#Region " Shares / Dollars Amount "

    Private _Apply_Quantity As Boolean
    <FormSeparatorAttribute("Quantity")>
    Public Property Apply_Quantity As Boolean
        Get
            Return _Apply_Quantity
        End Get
        Set(value As Boolean)
            _Apply_Quantity = value
        End Set
    End Property
    ''' <summary>
    ''' Holds shares or lots under By_Shares_or_Lots, but a money amount under By_Dollar_Amount. The
    ''' same field is then overwritten with the converted share count on the adjusted order.
    ''' </summary>
    Private _orderedQuantity As Single
    <Display(Name:="Shares / Lots")>
    Public Property orderedQuantity As Single
        Get
            Return _orderedQuantity
        End Get
        Set(value As Single)
            _orderedQuantity = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to no conversion, so a dollar amount applies only when the user picks
    ''' By_Dollar_Amount. As a display trigger, changing it calls GetDataFormDisplayRules with
    ''' "Conversion_Type".
    ''' </summary>
    Private _Conversion_Type As MarketMath.EnumShareConversionType = MarketMath.EnumShareConversionType.By_Shares_or_Lots
    <Display(Description:="Specifies the type of conversion applied to shares or lots. By_Shares_or_Lots = no conversion, By_Dollar_Amount = conversion to shares or lots from a money amount.")>
    <FormDisplayTrigger()>
    Public Property Conversion_Type As MarketMath.EnumShareConversionType
        Get
            Return _Conversion_Type
        End Get
        Set(value As MarketMath.EnumShareConversionType)
            _Conversion_Type = value
        End Set
    End Property
    ''' <summary>
    ''' The price basis for turning dollars into shares. It is read only on the By_Dollar_Amount
    ''' path and is shown only then.
    ''' </summary>
    Private _Convert_Using As Abstracts.CommonShared.EnumQuotePriceType = CommonShared.EnumQuotePriceType.LastTradePrice
    <Display(Description:="Specifies the price type to use as a conversion basis.")>
    Public Property Convert_Using As Abstracts.CommonShared.EnumQuotePriceType
        Get
            Return _Convert_Using
        End Get
        Set(value As Abstracts.CommonShared.EnumQuotePriceType)
            _Convert_Using = value
        End Set
    End Property

#End Region

#Region " Order Action "

    Private _Apply_Order_Action As Boolean
    <FormSeparatorAttribute("Order Action")>
    Public Property Apply_Order_Action As Boolean
        Get
            Return _Apply_Order_Action
        End Get
        Set(value As Boolean)
            _Apply_Order_Action = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to Buy when no action is chosen.
    ''' </summary>
    Private _orderAction As OrderBase.enumOrderAction = OrderBase.enumOrderAction.Buy
    <Display(Name:="Order Action")>
    Public Property orderAction As OrderBase.enumOrderAction
        Get
            Return _orderAction
        End Get
        Set(value As OrderBase.enumOrderAction)
            _orderAction = value
        End Set
    End Property

#End Region

    Private _Apply_Order_Term As Boolean

    Public Property Apply_Order_Term As Boolean
        Get
            Return _Apply_Order_Term
        End Get
        Set(value As Boolean)
            _Apply_Order_Term = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to a Day term.
    ''' </summary>
    Private _Order_Term As OrderBase.EnumOrderTerm = OrderBase.EnumOrderTerm.Day

    Public Property Order_Term As OrderBase.EnumOrderTerm
        Get
            Return _Order_Term
        End Get
        Set(value As OrderBase.EnumOrderTerm)
            _Order_Term = value
        End Set
    End Property

    ''' <summary>
    ''' Only the Conversion_Type trigger produces rules, and any other name returns an empty rule.
    ''' For example, By_Dollar_Amount puts Convert_Using in ShowProperties, while By_Shares_or_Lots
    ''' puts it in HideProperties, so the price basis is visible only when a conversion uses it.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim R As New DataFormDisplayRule
        Dim OtherFields As New List(Of String)
        Dim Triggered_Show_Fields As New List(Of String)
        Select Case PropertyName
            Case "Conversion_Type"
                Triggered_Show_Fields.Add("Convert_Using")
                If Conversion_Type = MarketMath.EnumShareConversionType.By_Dollar_Amount Then R.ShowProperties.AddRange(Triggered_Show_Fields) Else R.HideProperties.AddRange(Triggered_Show_Fields)
        End Select
        Return R
    End Function

#Region " Interval / Time_Span "

    ''' <summary>
    ''' Backing fields for the overridden bar settings, which are hidden from the form.
    ''' </summary>
    Private _Interval As HistQuoteDataBaseRequest.EnumBarInterval
    Private _Time_Span As HistQuoteDataBaseRequest.EnumBarTimeSpan

    ''' <summary>
    ''' Bar interval is not relevant for adjusting orders.
    ''' </summary>
    <HideFormMemberAttribute()>
    Public Overrides Property Interval As HistQuoteDataBaseRequest.EnumBarInterval
        Get
            Return _Interval
        End Get
        Set(value As HistQuoteDataBaseRequest.EnumBarInterval)
            _Interval = value
        End Set
    End Property

    ''' <summary>
    ''' Bar time span is not relevant for adjusting orders.
    ''' </summary>
    <HideFormMemberAttribute()>
    Public Overrides Property Time_Span As HistQuoteDataBaseRequest.EnumBarTimeSpan
        Get
            Return _Time_Span
        End Get
        Set(value As HistQuoteDataBaseRequest.EnumBarTimeSpan)
            _Time_Span = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The title is built by GetAutoInputTitle rather than formatted here.
    ''' </summary>
    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return GetAutoInputTitle()
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing for every property name, so this input supplies no custom drop-down lists.
    ''' </summary>
    Public Function GetCustomDataFormList(PropertyName As String) As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String)) Implements ICreateCustomDataFormList.GetCustomDataFormList
        Return Nothing
    End Function

End Class

#End Region
