Namespace Addin

    ''' <summary>
    ''' A command a utility hands the host to carry out on its order's account (flatten, cancel,
    ''' clear lists ...), for Symbol where the command is symbol-bound.
    ''' </summary>
    <Serializable()> Public Class StrategyUtilityOrderCommands : Inherits StrategyUtilityOutputItem

        Public Enum enumSpecializedOrderAction
            None = 0
            NotDefined = None
            Flatten_All
            Flatten_Symbol
            Flatten_Winners
            Flatten_Losers
            CloseAllOpenPositions
            CloseOrCancelPositionsInSameSymbol
            CancelAllOpenOrders
            CancelOrdersInAccountInSameSymbol
            CancelAllButMaxOrdersInPosition
            ClearOrderList
            ClearOrderListForAllAccounts
            ClearQueueCounter
            DoNotSendToMarket
            HaltStrategyAmmendment
        End Enum

        Public Property Order_Command As enumSpecializedOrderAction
        Public Property Minimum_Orders_Must_Exist As Integer
        Public Property Symbol As String

        Public Overrides ReadOnly Property Type As EnumStrategyUtilityOutputItemType
            Get
                Return EnumStrategyUtilityOutputItemType.OrderCommand
            End Get
        End Property

    End Class

End Namespace
