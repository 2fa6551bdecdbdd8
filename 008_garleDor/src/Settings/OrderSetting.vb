Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Attributes
Imports garleDor.Interfaces
Imports garleDor.Rules

Namespace Settings
''' <summary>
''' Order distribution limits and failure handling. The setters raise no change event; the form asks
''' GetDataFormDisplayRules which dependent fields to show when a trigger property changes.
''' </summary>
<Serializable(), System.ComponentModel.Bindable(True)>
Public NotInheritable Class OrderSetting
    Inherits ConfigSetting
    Implements IEditableObject, IGenerateDataFormDisplayRules

#Region "Events"
    Public Event OnEndEdit()
#End Region

    Public Enum EnumOrderDistribution
        Stocks
        Options
    End Enum

    ''' <summary>
    ''' Objects specifying what action to take after a failed order request.
    ''' </summary>
    Public Enum OrderFailedAction
        Do_Nothing
        Try_Again_Once
        ''' <summary>
        ''' This member is explicitly numbered 10, while the others are 0 and 1. Anything that
        ''' stores or compares the numeric value depends on it staying 10.
        ''' </summary>
        Try_Again_Up_To_X_Times = 10
    End Enum

    ''' <summary>
    ''' If enabled splits orders exceeding per order brokers limits into smaller orders.
    ''' </summary>
    <Display(Description:="Enables/disables order redistribution for orders with quantities exceeding per order brokers limits."),
     FormSeparator("Order Quantity Distribution")>
    Public Property Use_Order_Distribution As Boolean

    ''' <summary>
    ''' Orders larger than order limit of 10,000 shares and 1000 options lots will be reallocated into multiple orders. 
    ''' </summary>
    <Display(Description:="When set, orders are limited by max stock and option quantity limits versus predefined limits of 10,000 shares and 1000 lots respectively."), FormDisplayTrigger()>
    Public Property Override_Brokers_Quantity_Limits As Boolean   ' when false ion DESK will limit broker orders to 10,000 shares & 1000 option lots
 
    ''' <summary>
    ''' Max value for a given stock order.
    ''' </summary>
    <Display(Description:="Stock/Etf orders over this limit will be reallocated to smaller orders.")>
    Public Property Stock_Shares_Reallocation_Limit As Integer = 10000 ' note allows you to change order limit values ONLY IF the override_brokers_quantity_limit is immediately set 

    ''' <summary>
    ''' Max value for a given option order.
    ''' </summary>
    <Display(Description:="Option orders over this limit will be reallocated to smaller orders.")>
    Public Property Option_Lot_Reallocation_Limit As Integer = 1000 ' note allows you to change order limit values ONLY IF the override_brokers_quantity_limit is immediately set 


    ''' <summary>
    ''' Action to take when submitting a failed order.
    ''' </summary>
    <FormDisplayTrigger, FormSeparator()>
    <Display(Description:="Action to take when an entry or exit order receives an 'Order Failed' response from broker.")> _
    Public Property Order_Failed As OrderFailedAction = OrderFailedAction.Try_Again_Up_To_X_Times

    ''' <summary>
    ''' Number of failed order attempts before we give up.
    ''' </summary>
    <Display(Description:="The maximum amount of times to retry a failed entering or exiting order.")>
    Public Property Order_Failed_Retries As Integer
        Set(value As Integer)
            ' Clamped to the range 1 to MaxFailedAttemprts (500). For example, 0 is stored as 1
            ' and 900 is stored as 500.
            If value < 1 Then value = 1
            If value > MaxFailedAttemprts Then value = MaxFailedAttemprts
            _Order_Failed_Retries = value
        End Set
        Get
            Return _Order_Failed_Retries
        End Get
    End Property
    ''' <summary>
    ''' The field initializer bypasses the setter. Its default of 100 already lies within 1 to 500.
    ''' </summary>
    Dim _Order_Failed_Retries As Integer = 100

    ''' <summary>
    ''' Delay between order canceled retries, in seconds. Delay is asynchronous from append loop thread but structured by order, i.e. The entire circling is delayed at once regardless of the number of orders affected. Since order cancelation is generally is a short process this is desired.
    ''' </summary>
    <Display(Description:="Delay between canceled order retries in seconds.")> _
    Public Property Order_Failed_Retry_Delay_in_Seconds As Decimal
        Set(value As Decimal)
            ' Negative delays become 0. Decimal allows fractional seconds, such as 0.5.
            If value < 0 Then value = 0
            _Order_Failed_Retry_Delay_in_Seconds = value
        End Set
        Get
            Return _Order_Failed_Retry_Delay_in_Seconds
        End Get
    End Property
    Dim _Order_Failed_Retry_Delay_in_Seconds As Decimal = 2D

    ''' <summary>
    ''' Action to take when submitting pulling an a failed order.
    ''' </summary>
    <Display(Description:="Action to take cancel order receives an 'Order Failed' response from broker.")>
    <FormDisplayTrigger, FormSeparator()>
    Public Property Cancel_Order_Failed As OrderFailedAction = OrderFailedAction.Try_Again_Up_To_X_Times 'cancel order failed occur when responses are lost due to network outage, server endWork of circuit breker trigger.

    ''' <summary>
    ''' Number of cancel order attempts before we give up.
    ''' </summary>
    ''' <remarks>1 = gives up. Ranges from 1 to 500. 3 is suggested as good for live trading.</remarks>
    <Display(Description:="The maximum amount of times to retry a failed cancel order.")> _
    Public Property Cancel_Order_Failed_Retries As Integer
        Set(value As Integer)
            ' Same clamp as Order_Failed_Retries: 1 to 500.
            If value < 1 Then value = 1
            If value > MaxFailedAttemprts Then value = MaxFailedAttemprts
            _Cancel_Order_Failed_Retries = value
        End Set
        Get
            Return _Cancel_Order_Failed_Retries
        End Get
    End Property
    ''' <summary>
    ''' Upper bound shared by both retry setters. Changing it does not re-clamp values already
    ''' stored.
    ''' </summary>
    Dim MaxFailedAttemprts As Integer = 500
    Dim _Cancel_Order_Failed_Retries As Integer = 100

    ''' <summary>
    ''' Delay between order canceled retries, in seconds.
    ''' </summary>
    <Display(Description:="Delay between canceled order retries in seconds.")> _
    Public Property Cancel_Order_Failed_Retry_Delay_in_Seconds As Decimal
        Set(value As Decimal)
            ' Negative delays become 0. Fractional seconds are kept.
            If value < 0 Then value = 0
            _Cancel_Order_Failed_Retry_Delay_in_Seconds = value
        End Set
        Get
            Return _Cancel_Order_Failed_Retry_Delay_in_Seconds
        End Get
    End Property
    Dim _Cancel_Order_Failed_Retry_Delay_in_Seconds As Decimal = 2D

    ''' <summary>
    ''' Displays advanced menu settings granting access to how detailed behaviors are processed. Suggested for experts only.
    ''' </summary>
    ''' <remarks>Default is false. Advanced settings for experts only. No guarantee is made as when mishandled.</remarks>
    <Display(Description:="Displays advanced menu settings granting access to how detailed behaviors are processed. Suggested for experts only."),
     FormSeparator()>
    Public Property Show_Advanced_Menus_On_Order_Forms As Boolean 'access advanced settings.

    ''' <summary>
    ''' PropertyName must match a FormDisplayTrigger property name exactly, as a string. A name that
    ''' matches no case returns a rule with empty show and hide lists. The delay properties are
    ''' never shown or hidden here.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim rules As New DataFormDisplayRule
        Dim showproperty As New List(Of String)
        Dim hideproperty As New List(Of String)

        Select Case PropertyName

            Case "Order_Failed"
                Select Case Order_Failed
                    ' The retry count is shown only for Try_Again_Up_To_X_Times. Try_Again_Once
                    ' and Do_Nothing hide it.
                    Case OrderFailedAction.Try_Again_Up_To_X_Times
                        showproperty.AddRange(New String() {"Order_Failed_Retries"})
                    Case Else
                        hideproperty.AddRange(New String() {"Order_Failed_Retries"})
                End Select

            Case "Cancel_Order_Failed"
                Select Case Cancel_Order_Failed
                    ' Same rule for cancels: the count is visible only for
                    ' Try_Again_Up_To_X_Times.
                    Case OrderFailedAction.Try_Again_Up_To_X_Times
                        showproperty.AddRange(New String() {"Cancel_Order_Failed_Retries"})
                    Case Else
                        hideproperty.AddRange(New String() {"Cancel_Order_Failed_Retries"})
                End Select

            Case "Override_Brokers_Quantity_Limits"
                ' The reallocation limits can be edited in the form only while the override is on.
                If Override_Brokers_Quantity_Limits Then
                    showproperty.AddRange(New String() {"Stock_Shares_Reallocation_Limit", "Option_Lot_Reallocation_Limit"})
                Else
                    hideproperty.AddRange(New String() {"Stock_Shares_Reallocation_Limit", "Option_Lot_Reallocation_Limit"})
                End If

        End Select

        ' Either list may be empty. The rule then changes no visibility on that side.
        rules.ShowProperties.AddRange(showproperty)
        rules.HideProperties.AddRange(hideproperty)
        Return rules
    End Function

    Public Sub BeginEdit() Implements IEditableObject.BeginEdit

    End Sub

    Public Sub CancelEdit() Implements IEditableObject.CancelEdit

    End Sub

    Public Sub EndEdit() Implements IEditableObject.EndEdit
        RaiseEvent OnEndEdit()
    End Sub

    Public Function GetFailedOrderAction(ProviderResponse As garleDor.Provider.ProviderDataResponseStatus.EnumResponseStatus, IsCancelRequest As Boolean) As OrderFailedAction
        ' Chooses the cancel setting or the entry/exit setting by IsCancelRequest alone.
        If IsCancelRequest Then
            Return Cancel_Order_Failed
        Else
            Return Order_Failed
        End If
    End Function

    Public Function GetFailedOrderActionDelay(ProviderResponse As garleDor.Provider.ProviderDataResponseStatus.EnumResponseStatus, IsCancelRequest As Boolean) As Decimal
        ' Chooses the delay in seconds the same way, by IsCancelRequest alone. Both defaults are
        ' 2.
        If IsCancelRequest Then
            Return Cancel_Order_Failed_Retry_Delay_in_Seconds
        Else
            Return Order_Failed_Retry_Delay_in_Seconds
        End If
    End Function
End Class
End Namespace
