Namespace Addin

    ''' <summary>
    ''' The orders a utility cancelled (their ids) and what the host does with them afterwards.
    ''' </summary>
    <Serializable()> Public Class StrategyUtilityOrderCancelCommands : Inherits StrategyUtilityOutputItem

        ''' <summary>
        ''' Members count up from CancelOnly = 0, so KeepThenCancel is 1 and
        ''' cancel_queued_and_open_order is 2; reordering them changes the stored numbers.
        ''' </summary>
        Public Enum enumSpecializedCancelOrderAction
            CancelOnly = 0
            KeepThenCancel
            cancel_queued_and_open_order
        End Enum

        ''' <summary>
        ''' None is 0, so a command built with the parameterless constructor carries no extra
        ''' condition.
        ''' </summary>
        Public Enum enumSpecializedCancelOrderActionConditions
            None = 0
            only_if_no_percent_filled
            Cancel_then_flatten_if_filled
        End Enum

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Takes the root order's id as given; the ids to cancel are added afterwards through Add.
        ''' </summary>
        Public Sub New(CancelOrderAction As enumSpecializedCancelOrderAction, SpecialCancelOrderConditions As enumSpecializedCancelOrderActionConditions, RootOrderGUID As String)
            Me.CancelOrderAction = CancelOrderAction
            Me.SpecialCancelOrderConditions = SpecialCancelOrderConditions
            Me.RootOrderGUID = RootOrderGUID
        End Sub

        Public Property CancelOrderAction As enumSpecializedCancelOrderAction
        Public Property SpecialCancelOrderConditions As enumSpecializedCancelOrderActionConditions
        Public Property RootOrderGUID As String
        ''' <summary>
        ''' The list is created with each instance, so Add works at once on a new command.
        ''' </summary>
        Public Property ListOfOrderIDsToCancel As New List(Of String)

        ''' <summary>
        ''' Appends the id as given, so duplicates and Nothing end up in the list too.
        ''' </summary>
        Public Sub Add(OrderID As String)
            ListOfOrderIDsToCancel.Add(OrderID)
        End Sub

        ''' <summary>
        ''' The same for every instance; it tells this item apart from the others in
        ''' StrategyUtilityOutput.Items.
        ''' </summary>
        Public Overrides ReadOnly Property Type As EnumStrategyUtilityOutputItemType
            Get
                Return EnumStrategyUtilityOutputItemType.OrderCancelCommand
            End Get
        End Property

    End Class

End Namespace
