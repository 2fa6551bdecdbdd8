' Holds the settings a user edits for one order-cancel step: which orders to target (Mode),
' whether the root order is also cancelled, whether errors stop the flow, and an optional age
' filter on orders. Mode carries FormDisplayTrigger, and GetDataFormDisplayRules returns the rule
' that shows or hides Cancel_Root_Order for the current Mode. CanCancel tests a single order
' against the age filter. Symbol, Interval and Time_Span are overridden only so they can be hidden
' from the form.
Imports garleDor.Abstracts
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Interfaces
Imports garleDor.Rules
Imports garleDor.Attributes
Imports garleDor.Data
Imports System.Xml.Serialization

#Region " Interface "

<Serializable>
Public NotInheritable Class Cancel_Manager_SimpleInput

    Inherits garleDor.Addin.StrategyUtilityInput
    Implements IGenerateDataFormDisplayRules

    ''' <summary>
    ''' Values are explicit and grouped: 0 to 6 act on the orders list or account, 10 to 60 act on
    ''' the orders queue, and 99 deactivates the leg; the gaps mean values cannot be treated as a
    ''' contiguous range.
    ''' </summary>
    Public Enum EnumActivityMode
        Cancel_All_Open_Orders_Per_Associated_Account = 0

        Cancel_All_Associated_Buy_Orders_In_Orders_List = 1
        Cancel_All_Associated_Sell_Orders_In_Orders_List = 2
        Cancel_All_Associated_Buy_Or_Sell_Orders_In_Orders_List = 3

        Cancel_Associated_Root_Order = 4

        Cancel_All_Buy_Orders_In_Orders_List = 5
        Cancel_All_Sell_Orders_In_Orders_List = 6

        Cancel_All_Associated_Buy_Orders_In_Orders_Queue = 10
        Cancel_All_Associated_Sell_Orders_In_Orders_Queue = 20
        Cancel_All_Associated_Buy_Or_Sell_Orders_In_Orders_Queue = 30

        Cancel_All_Non_Associated_Orders_In_Orders_Queue = 40

        Cancel_All_Buy_Orders_In_Orders_Queue = 50
        Cancel_All_Sell_Orders_In_Orders_Queue = 60

        Deactivate_Order_Leg = 99
    End Enum

    Public Overrides Function GetIconName(Info As Addin.AddinClassInfo) As String
        Return "Addin_Cancel.png"
    End Function

    Private _Mode As EnumActivityMode
<Display(Description:="Specifies the price type that set limit price. Note : Cancellation of limit orders from other legs may require the current leg to 'NOT' be 'LINKED' to another order.")> _
<FormDisplayTrigger()>
    Public Property Mode() As EnumActivityMode
        Get
            Return _Mode
        End Get
        Set(value As EnumActivityMode)
            _Mode = value
        End Set
    End Property

    Private _Cancel_Root_Order As Boolean
<Display(Description:="Specifies the cancel operation to also cancel associated root order.")>
    Public Property Cancel_Root_Order() As Boolean
        Get
            Return _Cancel_Root_Order
        End Get
        Set(value As Boolean)
            _Cancel_Root_Order = value
        End Set
    End Property

    Private _Ignore_Errors As Boolean
<Display(Description:="Specifies the solution to ignore errors. Example : While trying to cancel all open order yet none are found. Previously this would cause an error and stop flow to child items. If you choose it ignore errors, the workflow would continue as if there were no errors.")>
    Public Property Ignore_Errors() As Boolean
        Get
            Return _Ignore_Errors
        End Get
        Set(value As Boolean)
            _Ignore_Errors = value
        End Set
    End Property

    Private _Use_Time_Criteria As Boolean
<Display(Description:="Specifies the cancel operation to use time criteria to select orders.")>
<FormSeparatorAttribute("Time Criteria")>
    Public Property Use_Time_Criteria() As Boolean
        Get
            Return _Use_Time_Criteria
        End Get
        Set(value As Boolean)
            _Use_Time_Criteria = value
        End Set
    End Property


    ''' <summary>
    ''' Read only when Use_Time_Criteria is set; with a value of zero, any order placed before now
    ''' passes CanCancel.
    ''' </summary>
    Private _Older_Than As Decimal
<Display(Description:="Specifies the time amount by which the order's 'PlacedTime' must older than.")>
    Public Property Older_Than() As Decimal
        Get
            Return _Older_Than
        End Get
        Set(value As Decimal)
            _Older_Than = value
        End Set
    End Property

    Private _Older_Than_Units As CommonShared.EnumTimeUnits
    <Display(Description:="Specifies the time unit by which the order's 'PlacedTime' time must older than.")>
    Public Property Older_Than_Units() As CommonShared.EnumTimeUnits
        Get
            Return _Older_Than_Units
        End Get
        Set(value As CommonShared.EnumTimeUnits)
            _Older_Than_Units = value
        End Set
    End Property

    Private _Symbol As String
    ''' <summary>
    ''' Stored in its own field rather than the base property, and hidden so the form never shows
    ''' it.
    ''' </summary>
    <HideFormMember()>
    Public Overrides Property Symbol() As String
        Get
            Return _Symbol
        End Get
        Set(value As String)
            _Symbol = value
        End Set
    End Property

    ''' <summary>
    ''' Only the "Mode" property produces a rule; any other name returns an empty rule. For example,
    ''' Mode = Cancel_Associated_Root_Order (4) puts "Cancel_Root_Order" in HideProperties, while
    ''' Mode = Cancel_All_Buy_Orders_In_Orders_List (5) puts it in ShowProperties.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim _DataFormDisplayRule As New DataFormDisplayRule
        Dim _AssociatedToHide As New List(Of String)
        Dim _NewCommandList As New List(Of String)

        Select Case PropertyName
            Case "Mode"
                _NewCommandList.AddRange(New String() {"Cancel_Root_Order"})
                Select Case Mode
                    Case EnumActivityMode.Deactivate_Order_Leg, EnumActivityMode.Cancel_Associated_Root_Order
                        _DataFormDisplayRule.HideProperties.AddRange(_NewCommandList)

                    Case Else
                        _DataFormDisplayRule.ShowProperties.AddRange(_NewCommandList)
                End Select
        End Select

        Return _DataFormDisplayRule
    End Function

    ''' <summary>
    ''' Declared only to apply HideFormMember to the inherited bar settings.
    ''' </summary>
    <HideFormMember()>
    Public Overrides Property Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval

    <HideFormMember()>
    Public Overrides Property Time_Span As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' Built from the base class's automatic title.
            Return MyBase.GetAutoInputTitle
        End Get
    End Property

    ''' <summary>
    ''' Defaults: a new instance cancels the root order and continues after errors; Mode starts at 0
    ''' and Use_Time_Criteria at False.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Cancel_Root_Order = True
        Ignore_Errors = True
    End Sub

    ''' <summary>
    ''' Both checks always return True, so every combination of settings is accepted.
    ''' </summary>
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    Public Overrides Function IsValid() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' With the time filter off, every order passes. Otherwise Older_Than is converted to minutes
    ''' in Older_Than_Units and added to the placed time, and the order passes only if that moment
    ''' is strictly before local Now. If ToMinutes gives 120, an order placed at 09:00 passes at
    ''' 11:01 but not at exactly 11:00. orderPlacedTime must be on the same local clock as Now.
    ''' </summary>
    Friend Function CanCancel(ByVal o As [OrderBase]) As Boolean
        If Use_Time_Criteria Then
            Return Date.Compare(o.orderPlacedTime.AddMinutes(CommonShared.ToMinutes(Me.Older_Than_Units, Me.Older_Than)), Now) < 0
        End If

        Return True

    End Function

End Class

#End Region
