' Serializable input form for OrderCommands. It holds the chosen Order_Command, the minimum order
' count that guards forwarded commands, a Symbol, and an Account picked from the account list.
' Interval and Time_Span are overridden only to hide them. Order_Command is a display trigger.
' GetDataFormDisplayRules maps each command to which of Symbol, Minimum_Orders_Must_Exist and
' Account the form shows, matching the inputs GetData reads for that command.
#Region " Imports "

Imports System.ComponentModel.DataAnnotations
Imports garleDor.Addin
Imports garleDor.Abstracts
Imports garleDor.Attributes
Imports garleDor.Rules
Imports garleDor.Interfaces
Imports garleDor.Data

#End Region

#Region "Input"

<Serializable>
Public NotInheritable Class OrderCommandsInput
    Inherits StrategyUtilityInput
    Implements IGenerateDataFormDisplayRules

#Region " Private "

    Private _Order_Command As StrategyUtilityOrderCommands.enumSpecializedOrderAction
    ''' <summary>
    ''' GetData compares both associated orders and positions against this value. With the default
    ''' of 2, a lone order never passes the Case Else check.
    ''' </summary>
    Private _Minimum_Orders_Must_Exist As Integer = 2
    Private _Symbol As String
    Private _Account As String
    Private _Interval As HistQuoteDataBaseRequest.EnumBarInterval
    Private _Time_Span As HistQuoteDataBaseRequest.EnumBarTimeSpan
#End Region

#Region " Public "

    <FormDisplayTrigger>
    Public Property Order_Command As StrategyUtilityOrderCommands.enumSpecializedOrderAction
        Get
            Return _Order_Command
        End Get
        Set(value As StrategyUtilityOrderCommands.enumSpecializedOrderAction)
            _Order_Command = value
        End Set
    End Property

    <Display(Description:="Specifies the minimum orders that are expected to be open prior to any actions taken. This feature ensures all intended orders are ready to be acted upon.")>
    Public Property Minimum_Orders_Must_Exist As Integer
        Get
            Return _Minimum_Orders_Must_Exist
        End Get
        Set(value As Integer)
            _Minimum_Orders_Must_Exist = value
        End Set
    End Property

    ''' <summary>
    ''' Read by CancelOrdersInAccountInSameSymbol and copied onto forwarded commands.
    ''' </summary>
    Public Overrides Property Symbol As String
        Get
            Return _Symbol
        End Get
        Set(value As String)
            _Symbol = value
        End Set
    End Property

    ''' <summary>
    ''' Read only by CloseAllOpenPositions and CancelAllOpenOrders in GetData.
    ''' </summary>
    <DisplayAsAccountList()>
    Public Property Account As String
        Get
            Return _Account
        End Get
        Set(value As String)
            _Account = value
        End Set
    End Property

    <HideFormMemberAttribute()>
    Public Overrides Property Interval As HistQuoteDataBaseRequest.EnumBarInterval
        Get
            Return _Interval
        End Get
        Set(value As HistQuoteDataBaseRequest.EnumBarInterval)
            _Interval = value
        End Set
    End Property

    <HideFormMemberAttribute()>
    Public Overrides Property Time_Span As HistQuoteDataBaseRequest.EnumBarTimeSpan
        Get
            Return _Time_Span
        End Get
        Set(ByVal value As HistQuoteDataBaseRequest.EnumBarTimeSpan)
            _Time_Span = value
        End Set
    End Property

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' For example, CancelAllButMaxOrdersInPosition with a minimum of 3 gives
            ' "CancelAllButMaxOrdersInPosition 3".
            Return $"{Order_Command.ToString} {Minimum_Orders_Must_Exist}"
        End Get
    End Property

#End Region

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Only the Order_Command trigger yields rules, and any other property name returns an empty
    ''' rule.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim R As New DataFormDisplayRule
        Dim OtherFields As New List(Of String)
        Dim Triggered_Show_Fields As New List(Of String)
        Select Case PropertyName
            Case "Order_Command"
                ' Symbol is the triggered field and Minimum_Orders_Must_Exist is the other field.
                ' Each command case below puts each of them into either the show list or the hide
                ' list.
                Triggered_Show_Fields.Add("Symbol")
                OtherFields.Add("Minimum_Orders_Must_Exist")

                Select Case Order_Command
                    ' The symbol cancel runs immediately in GetData without checking the minimum,
                    ' so only Symbol is shown.
                    Case StrategyUtilityOrderCommands.enumSpecializedOrderAction.CancelOrdersInAccountInSameSymbol
                        R.ShowProperties.AddRange(Triggered_Show_Fields)
                        R.HideProperties.AddRange(OtherFields)
                    ' This command reaches GetData's Case Else, which checks the minimum and
                    ' forwards the symbol, so both are shown.
                    Case StrategyUtilityOrderCommands.enumSpecializedOrderAction.CancelAllButMaxOrdersInPosition
                        R.ShowProperties.AddRange(Triggered_Show_Fields)
                        R.ShowProperties.AddRange(OtherFields)
                    Case StrategyUtilityOrderCommands.enumSpecializedOrderAction.None,
                    StrategyUtilityOrderCommands.enumSpecializedOrderAction.ClearOrderList,
                    StrategyUtilityOrderCommands.enumSpecializedOrderAction.CloseOrCancelPositionsInSameSymbol,
                    StrategyUtilityOrderCommands.enumSpecializedOrderAction.ClearQueueCounter,
                    StrategyUtilityOrderCommands.enumSpecializedOrderAction.ClearOrderListForAllAccounts,
                    StrategyUtilityOrderCommands.enumSpecializedOrderAction.DoNotSendToMarket,
                    StrategyUtilityOrderCommands.enumSpecializedOrderAction.HaltStrategyAmmendment
                        ' These commands read neither the symbol nor the minimum.
                        R.HideProperties.AddRange(OtherFields)
                        R.HideProperties.AddRange(Triggered_Show_Fields)
                    Case StrategyUtilityOrderCommands.enumSpecializedOrderAction.CloseAllOpenPositions,
                         StrategyUtilityOrderCommands.enumSpecializedOrderAction.CancelAllOpenOrders
                        ' These two also hide both fields. Their Account field is handled by the
                        ' toggle below.
                        R.HideProperties.AddRange(OtherFields)
                        R.HideProperties.AddRange(Triggered_Show_Fields)
                    ' Any command not listed is forwarded by GetData, which checks the minimum but
                    ' not the symbol here.
                    Case Else
                        R.ShowProperties.AddRange(OtherFields)
                        R.HideProperties.AddRange(Triggered_Show_Fields)
                End Select
                ' Passes True only for CloseAllOpenPositions and CancelAllOpenOrders, the two
                ' commands for which GetData reads Account. For example, ClearOrderList passes
                ' False.
                R.AddToogleType("Account", (Order_Command = StrategyUtilityOrderCommands.enumSpecializedOrderAction.CloseAllOpenPositions OrElse Order_Command = StrategyUtilityOrderCommands.enumSpecializedOrderAction.CancelAllOpenOrders))
        End Select
        Return R
    End Function

End Class

#End Region
