' An order-type strategy utility that carries out or forwards the command chosen in
' OrderCommandsInput. GetData resolves the order associated with the input, then branches on
' Order_Command. Some commands act at once through e.garleDor.Order, by clearing lists or history
' or by cancelling or closing by account or symbol, and then report a StrategyUtilityItemStatus.
' None and DoNotSendToMarket report an error. Any other command is forwarded as a
' StrategyUtilityOrderCommands item, but only once enough associated orders and positions exist.
' Every path returns one StrategyUtilityOutput.
#Region " Imports "

Imports garleDor.Addin
Imports garleDor.Abstracts

#End Region

<Serializable>
Public NotInheritable Class OrderCommands
    Inherits Addin.StrategyUtilityBase

#Region " AddinInfo "

    Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Dim R As New Addin.AddinClassInfo
            With R
                .UniqueGUID = "B99092EC-C768-41E7-BAAA-425866C0E4A1"
                .AddinType = AddinClassInfo.EnumAddinType.Order
                .Title = "[i] Order Commands"
                .Description = "Directs order leg to execute a specific command i.e. Close Associated Positions."
                .QuickInfoURL = "http://www.addinhelp.example/DataWarehouse/Help/Manual/05_Working_With_garleDor/_Strategies/Strategy_Reference/Strategy_Utility/20_Order_Commands.htm"
                .Version = 2
                .Released = #4/15/2015#
            End With
            Return R
        End Get
    End Property

#End Region

    Public Function GetData(e As OrderCommandsInput) As StrategyUtilityOutput
        Dim R As New StrategyUtilityOutput
        ' May be Nothing, and only the Case Else branch reads it.
        Dim CurrentOrder = e.garleDor.Order.GetAssociatedOrder(e.AssociatedOrderInfo)

        Select Case e.Order_Command
            Case StrategyUtilityOrderCommands.enumSpecializedOrderAction.None,
                StrategyUtilityOrderCommands.enumSpecializedOrderAction.DoNotSendToMarket
                ' These commands perform no action, so the error text names the command to explain
                ' the empty result.
                R.Errors.Add($"Order Command set to : {e.Order_Command.ToString} ")
            Case StrategyUtilityOrderCommands.enumSpecializedOrderAction.HaltStrategyAmmendment
                ' Reports success without calling any order method.
                R.Add(New StrategyUtilityItemStatus(True))
            Case StrategyUtilityOrderCommands.enumSpecializedOrderAction.ClearOrderList
                ' The ?. skips the clear when no root order is found, and success is still
                ' reported in that case.
                e.garleDor.Order.GetAssociatedRootOrder(e.AssociatedOrderInfo)?.OrderHistory.Clear()
                R.Add(New StrategyUtilityItemStatus(True))
            Case StrategyUtilityOrderCommands.enumSpecializedOrderAction.ClearQueueCounter
                ' Uses the account of the associated order, not the Account property chosen on the
                ' form.
                e.garleDor.Order.ClearOrdersListPerAccount(e.AssociatedOrderInfo.AssociatedOrder.accountID)
                R.Add(New StrategyUtilityItemStatus(True))
            Case StrategyUtilityOrderCommands.enumSpecializedOrderAction.CancelOrdersInAccountInSameSymbol
                Dim Resp = e.garleDor.Order.CancelOrdersInOrderListBySymbol(e.AssociatedOrderInfo.AssociatedOrder.accountID, e.Symbol, False)
                ' Success means the cancel response came back with an empty error list.
                R.Add(New StrategyUtilityItemStatus(Not Resp.Errors.Any()))
            Case StrategyUtilityOrderCommands.enumSpecializedOrderAction.ClearOrderListForAllAccounts
                e.garleDor.Order.ClearOrdersListForAllAccounts()
                R.Add(New StrategyUtilityItemStatus(True))
            Case StrategyUtilityOrderCommands.enumSpecializedOrderAction.CloseOrCancelPositionsInSameSymbol
                Dim RootOrder = e.garleDor.Order.GetAssociatedRootOrder(e.AssociatedOrderInfo)
                If RootOrder IsNot Nothing Then
                    ' A fresh OrderList supplies default values. Copying them onto the root order,
                    ' clearing its history and zeroing TotalFilledOutstanding resets its
                    ' identifiers, quantities, status and response fields while keeping the same
                    ' root object.
                    Dim NewPositionOrder = New OrderList
                    With RootOrder
                        .OrderHistory.Clear() : .orderId = NewPositionOrder.orderId : .clientOrderId = NewPositionOrder.clientOrderId : .Flag = NewPositionOrder.Flag : .ResponseExecutedTime = NewPositionOrder.orderExecutedTime : .orderPlacedTime = NewPositionOrder.orderPlacedTime : .orderedQuantity = NewPositionOrder.orderedQuantity : .TotalFilledOutstanding = 0 : .orderStatus = NewPositionOrder.orderStatus : .ResponseExecutedPrice = NewPositionOrder.executedPrice : .ResponseOrderAction = NewPositionOrder.orderAction : .ResponseExecutedPrice = NewPositionOrder.executedPrice : .ResponseExecutedTime = NewPositionOrder.orderExecutedTime : .ResponseWasCancelled = NewPositionOrder.IsCancelled : .ResponseWasSoldSHort = NewPositionOrder.IsSoldShort
                    End With
                End If
                R.Add(New StrategyUtilityItemStatus(True))
            Case StrategyUtilityOrderCommands.enumSpecializedOrderAction.CloseAllOpenPositions
                ' This command and CancelAllOpenOrders act on the Account chosen on the form. The
                ' form shows that field only for these two commands.
                e.garleDor.Order.CloseAllOpenPositions(e.Account)
                R.Add(New StrategyUtilityItemStatus(True))
            Case StrategyUtilityOrderCommands.enumSpecializedOrderAction.CancelAllOpenOrders
                e.garleDor.Order.CancelAllOrders(e.Account)
                R.Add(New StrategyUtilityItemStatus(True))
            Case Else
                Dim RootOrder = e.garleDor.Order.GetAssociatedRootOrder(e.AssociatedOrderInfo)
                ' Both the count of associated order numbers and the count of positions found
                ' through the root order must reach the minimum. For example, with the default of
                ' 2, two associated orders but one matching position fails and adds the error.
                If CurrentOrder IsNot Nothing AndAlso CurrentOrder.AssociatedOrderNumbers.Count >= e.Minimum_Orders_Must_Exist AndAlso e.garleDor.Order.GetAccountPositionsBySymbolUsingRootOrder(CurrentOrder.accountID, RootOrder).Count >= e.Minimum_Orders_Must_Exist Then
                    ' The command is forwarded with its minimum and symbol instead of being
                    ' executed here.
                    Dim Output As New StrategyUtilityOrderCommands
                    Output.Order_Command = e.Order_Command
                    Output.Minimum_Orders_Must_Exist = e.Minimum_Orders_Must_Exist
                    Output.Symbol = e.Symbol
                    R.Add(Output)
                Else
                    R.Errors.Add("Not enough associated orders")
                End If
        End Select

        Return R
    End Function
End Class
