Imports garleDor.Interfaces
Imports garleDor.Attributes
Imports garleDor.Rules
Imports garleDor.Abstracts
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Addin

<Serializable()>
Public NotInheritable Class OrderCancelCommandsInput
    Inherits StrategyUtilityInput
    Implements IGenerateDataFormDisplayRules

#Region "Inputs"
    Public Overrides Function GetIconName(a As AddinClassInfo) As String
        Return "Addin_Cancel.png"
    End Function

    ''' <summary>
    ''' Applied in GetData after the status and scope filters. Current_Leg_And_All_Others drops no
    ''' legs.
    ''' </summary>
    Public Enum EnumTargetedLegType
        Current_Leg_Only = 0
        Current_Leg_And_All_Others = 1
        Others_Excluding_Current_Leg = 2
    End Enum

    ''' <param name="X">Sets the targeted scope of orders to whether just the current order as specified... 
    ''' or the root and all active child orders rather the current order and each active child orders. 
    ''' </param>
    Public Property Target_Leg_Type As EnumTargetedLegType

    <Display(Description:="Specifies the cancel operation to also cancel associated root order.")>
    Public Property Cancel_Root_Order As Boolean = True

    Public Property Cancel_Type As StrategyUtilityOrderCancelCommands.enumSpecializedCancelOrderAction

    ''' <summary>
    ''' Any_Type skips the entry and exit filter entirely.
    ''' </summary>
    Public Enum EnumTargetedLegScope
        Any_Type = 0 'filter entering and exiting
        Entry_Orders = 1
        Exiting_Orders = 2
    End Enum

    Public Property Scope As EnumTargetedLegScope

    ''' <summary>
    ''' Any keeps every cancellable leg. Each other value matches exactly one order status.
    ''' </summary>
    Public Enum EnumLegStatus
        Any = 0
        Open_Orders = 1
        Queued_Order = 2
        Partially_Filled = 3
    End Enum

    Public Property Target_Order_Status As EnumLegStatus

    Public Property Special_Cancel_Order_Conditions As StrategyUtilityOrderCancelCommands.enumSpecializedCancelOrderActionConditions

#Region "Hide Inputs"

    <HideFormMember()>
    Public Overrides Property Symbol As String

    ''' <summary>
    ''' The shortest timespan is one minute. Some Data Servers do support the 1-minute interval calendar day ranges but most Data Servers do not have the extra storage space to support it all.
    ''' </summary>
    <HideFormMember()>
    Public Overrides Property Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval

    ''' <summary>
    ''' Data is stored in the Database by Minutes, Days, Weeks, or Months. This setting determines what unit the data is grouped by when generating output. 
    ''' Generally Minutes and Days are used for intraday results and Weeks and Months may used for EOD.
    ''' </summary>
    <HideFormMember()>
    Public Overrides Property Time_Span As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan
#End Region

#End Region

#Region "Do not allow this yet..."

    ''' <summary>
    ''' No property name has a case here, so the form always receives an empty rule.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim r As New DataFormDisplayRule
        Dim PropertiesToShow As New List(Of String)
        Dim PropertiesToHide As New List(Of String)
        Select Case PropertyName

        End Select
        Return r
    End Function

#End Region

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return Me.GetAutoInputTitle()
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' True only when the root is cancellable, the only_if_no_percent_filled condition is either
    ''' not chosen or the root has no fills, and Cancel_Type is cancel_queued_and_open_order. Any
    ''' other cancel type returns False even for a cancellable root.
    ''' </summary>
    Public Function CanCancelRootOrder(RootOrder As Order) As Boolean
        If RootOrder.CanCancel Then
            If Me.Special_Cancel_Order_Conditions <> StrategyUtilityOrderCancelCommands.enumSpecializedCancelOrderActionConditions.only_if_no_percent_filled OrElse
                Not RootOrder.HasFilledOrders Then
                Return Me.Cancel_Type = StrategyUtilityOrderCancelCommands.enumSpecializedCancelOrderAction.cancel_queued_and_open_order
            End If
        End If
        Return False
    End Function
End Class
