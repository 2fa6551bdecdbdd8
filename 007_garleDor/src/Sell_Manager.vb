' Generates exit orders for a strategy, either by closing positions across a whole account or by
' selling out what the associated order's root has filled. GetData is the single entry point: it
' validates the input, picks the path from the mode, and reports success as one
' StrategyUtilityItemStatus in the returned output. On the per-order path it nets filled entry
' quantities against filled exits per symbol and action, sizes each exit by mode, and places one
' virtual order per group. Helper_Sell_Manager_GetVirtualSellOrder builds each of those orders
' from a copy of the associated order. Errors from any step are collected in the output rather
' than thrown.
Imports garleDor.Addin

<Serializable()> _
Public NotInheritable Class Sell_Manager
    Inherits StrategyUtilityBase

#Region "Implementation"

    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get
            ' A new info object is built on every read, registering the add-in as a virtual order
            ' generator.
            Dim _AddinClassInfo As New AddinClassInfo
            _AddinClassInfo.Title = "[i] Sell Manager ( Multiple Orders )"
            _AddinClassInfo.Description = "Systematically sells securities based on various modes and criteria."
            _AddinClassInfo.UniqueGUID = "B58F7067-925E-4D95-9E32-64959B3EC0F0"
            _AddinClassInfo.AddinType = AddinClassInfo.EnumAddinType.VirtualOrderGenerator
            _AddinClassInfo.QuickInfoURL = "http://help.example/Manual/Strategy_Utility/20_Sell_Manager.htm"
            _AddinClassInfo.Version = 1
            _AddinClassInfo.Released = #6/12/2016#
            Return _AddinClassInfo
        End Get
    End Property

    ''' <summary>
    ''' Returns an output that holds either errors or one status item whose Value tells whether the
    ''' requested selling or closing happened.
    ''' </summary>
    Public Overloads Function GetData(e As Sell_ManagerInput) As StrategyUtilityOutput

        Dim _StrategyUtilityOutput As New StrategyUtilityOutput

        ' The input's own errors are copied over, and a generic message is added when it reports
        ' none, so an invalid result always carries at least one error.
        If Not e.IsValid Then
            _StrategyUtilityOutput.Errors.Clear()
            _StrategyUtilityOutput.Errors.Add(e.Errors)
            If Not _StrategyUtilityOutput.Errors.HasErrors Then
                _StrategyUtilityOutput.Errors.Add("Check input")
            End If
            Return _StrategyUtilityOutput
        End If

        ' The status starts as False and is set True only on the success paths below.
        Dim _StrategyUtilityItemStatus As New StrategyUtilityItemStatus(False)
        Select Case e.Mode
            ' The five account-wide modes act on every position of the associated order's account,
            ' not just this order's fills.
            Case Sell_ManagerInput.EnumActivityMode.Close_All_Positions_Per_Account, Sell_ManagerInput.EnumActivityMode.Close_All_Losers_Per_Account, Sell_ManagerInput.EnumActivityMode.Close_All_Winners_Per_Account, Sell_ManagerInput.EnumActivityMode.Close_Long_Shares_Per_Account, Sell_ManagerInput.EnumActivityMode.Close_Short_Shares_Per_Account

                Dim _CloseStatus As Response.BasicResponse = Nothing
                Select Case e.Mode
                    Case Sell_ManagerInput.EnumActivityMode.Close_All_Positions_Per_Account
                        _CloseStatus = e.garleDor.Order.CloseAllOpenPositions(e.AssociatedOrderInfo.AssociatedOrder.accountID)
                    Case Sell_ManagerInput.EnumActivityMode.Close_All_Losers_Per_Account
                        _CloseStatus = e.garleDor.Order.CloseAllLosers(e.AssociatedOrderInfo.AssociatedOrder.accountID)
                    Case Sell_ManagerInput.EnumActivityMode.Close_All_Winners_Per_Account
                        _CloseStatus = e.garleDor.Order.CloseAllWinners(e.AssociatedOrderInfo.AssociatedOrder.accountID)
                    Case Sell_ManagerInput.EnumActivityMode.Close_Long_Shares_Per_Account
                        _CloseStatus = e.garleDor.Order.CloseAllSharesLong(e.AssociatedOrderInfo.AssociatedOrder.accountID)
                    Case Sell_ManagerInput.EnumActivityMode.Close_Short_Shares_Per_Account
                        _CloseStatus = e.garleDor.Order.CloseAllSharesShort(e.AssociatedOrderInfo.AssociatedOrder.accountID)
                End Select

                ' A missing response counts as a failure, so success is reported only when the
                ' close call returned a response without errors.
                If _CloseStatus Is Nothing OrElse _CloseStatus.Errors.HasErrors Then
                    If Not _CloseStatus Is Nothing Then
                        _StrategyUtilityOutput.Errors.Add(_CloseStatus.Errors)
                    Else
                        _StrategyUtilityOutput.Errors.Add("Error failed to report properly : Sell manager.")
                    End If
                Else
                    _StrategyUtilityItemStatus.Value = True
                    _StrategyUtilityOutput.Add(_StrategyUtilityItemStatus)
                End If

                ' The root order is cancelled only after a clean close, so a failed close leaves
                ' it in the queue.
                If e.Close_After_Sell AndAlso Not _StrategyUtilityOutput.Errors.HasErrors Then
                    Dim _RelatedOrder As Abstracts.Order = e.garleDor.Order.GetAssociatedRootOrder(e.AssociatedOrderInfo)
                    e.garleDor.Order.CancelOrderInOrderQueue(_RelatedOrder)
                End If

                Return _StrategyUtilityOutput
            Case Else

                ' Every other mode works on the root order's history, and a missing root or an
                ' empty entry history both produce the same error.
                Dim _RelatedOrder As Abstracts.Order = e.garleDor.Order.GetAssociatedRootOrder(e.AssociatedOrderInfo)
                If _RelatedOrder IsNot Nothing Then
                    ' Entry legs count when they are still working or already filled, so a partly
                    ' filled working leg is kept here.
                    Dim _EnteringTradeHistory As List(Of Abstracts.OrderHistoryReference) = _RelatedOrder.OrderHistory.Where(Function(x) x.IsEnteringTrade() AndAlso (x.orderStatus = Abstracts.OrderBase.EnumOrderStatus.Ready_Running_Triggered_Armed_Queued OrElse x.orderStatus = Abstracts.OrderBase.EnumOrderStatus.Filled)).ToList
                    If _EnteringTradeHistory.Count > 0 Then
                        Dim _ExitingTradeHistory As List(Of Abstracts.OrderHistoryReference) = (From x In _RelatedOrder.OrderHistory Where x.IsExitingTrade() AndAlso (x.orderStatus = Abstracts.OrderBase.EnumOrderStatus.Ready_Running_Triggered_Armed_Queued OrElse x.orderStatus = Abstracts.OrderBase.EnumOrderStatus.Filled)).ToList
                        ' Only fully filled legs count toward these totals, which decide whether
                        ' everything entered has already been exited.
                        Dim _EnteredShares As Decimal = (From x In _EnteringTradeHistory Where x.orderStatus = Abstracts.OrderBase.EnumOrderStatus.Filled).Sum(Function(x) x.filledQuantity)
                        Dim _ExitedShares As Decimal = (From x In _ExitingTradeHistory Where x.orderStatus = Abstracts.OrderBase.EnumOrderStatus.Filled).Sum(Function(x) x.filledQuantity)
                        Dim _SoldAllShares As Boolean = (_EnteredShares = _ExitedShares)
                        Dim _OpenLegs As Boolean = _RelatedOrder.OrderHistory.Any(Function(x) x.orderStatus = Abstracts.OrderBase.EnumOrderStatus.Ready_Running_Triggered_Armed_Queued)
                        ' If every filled share is exited and nothing is still working, the job is
                        ' already done: the result is True and no order is placed or cancelled.
                        If _SoldAllShares AndAlso Not _OpenLegs Then
                            _StrategyUtilityItemStatus.Value = True
                            _StrategyUtilityOutput.Add(_StrategyUtilityItemStatus)
                            Return _StrategyUtilityOutput
                        End If
                        ' True when an entry leg is still working, which is treated as a partial
                        ' fill in the options below.
                        Dim _EntryLegPartiallyFilledLegs As Boolean = _RelatedOrder.OrderHistory.Any(Function(x) x.IsEnteringTrade AndAlso x.orderStatus = Abstracts.OrderBase.EnumOrderStatus.Ready_Running_Triggered_Armed_Queued)

                        Dim _GroupsExitQtys As New List(Of KeyValuePair(Of String, Integer))
                        Dim _Details As New List(Of KeyValuePair(Of String, Integer))

                        ' Entry and exit legs are grouped by symbol and action joined with a
                        ' colon, and the key is split apart again when exit orders are built.
                        Dim _EnteringTradeHistoryGrouping As IEnumerable(Of IGrouping(Of String, Abstracts.OrderHistoryReference)) = _EnteringTradeHistory.GroupBy(Function(x) x.Quote.symbol & ":" & x.orderAction)
                        Dim _ExitingTradeHistoryGrouping As IEnumerable(Of IGrouping(Of String, Abstracts.OrderHistoryReference)) = _ExitingTradeHistory.GroupBy(Function(x) x.Quote.symbol & ":" & x.orderAction)

                        Dim _CalcGroupQty As KeyValuePair(Of String, Integer) = Nothing

                        ' While an entry is still filling, a percentage or fixed-amount request
                        ' becomes a sell of everything remaining; this changes the Mode on the
                        ' caller's input object.
                        If e.Sell_Remaining_If_Partially_Filled Then
                            If _EntryLegPartiallyFilledLegs Then
                                If e.Mode = Sell_ManagerInput.EnumActivityMode.Sell_Percentage_Per_Associated_Order OrElse e.Mode = Sell_ManagerInput.EnumActivityMode.Sell_Specific_Amount_Per_Associated_Order Then
                                    e.Mode = Sell_ManagerInput.EnumActivityMode.Sell_Remaining_Per_Associated_Order
                                End If
                            End If
                        End If

                        For Each _Group In _EnteringTradeHistoryGrouping
                            ' An exit group is subtracted only when its key equals this entry
                            ' group's symbol joined with the exit counterpart of its action.
                            ' Example: 100 filled in the entry group minus 30 filled in a
                            ' matching exit group leaves 70.
                            Dim _ExitedGroupSum As Integer = CInt(_ExitingTradeHistoryGrouping.Where(Function(x) x.Key = _Group.First().Quote.symbol & ":" & Abstracts.OrderBase.GetExitActionType(_Group.First().orderAction)).Sum(Function(x) x.Sum(Function(p) p.filledQuantity)))
                            ' Group sums include the filled quantity of working legs, unlike the
                            ' filled-only totals above.
                            _CalcGroupQty = New KeyValuePair(Of String, Integer)(_Group.Key, CInt(_Group.Sum(Function(x) x.filledQuantity) - _ExitedGroupSum))
                            _GroupsExitQtys.Add(_CalcGroupQty)
                        Next

                        ' Sizes each group's exit by mode. Fixed amount caps it, so 70 remaining
                        ' with Total_Amount 100 gives 70. Percentage multiplies and rounds with
                        ' CInt, so 70 times 0.5 gives 35.
                        For Each _ExitGroup In _GroupsExitQtys
                            Select Case e.Mode
                                Case Sell_ManagerInput.EnumActivityMode.Sell_Specific_Amount_Per_Associated_Order
                                    _CalcGroupQty = New KeyValuePair(Of String, Integer)(_ExitGroup.Key, CInt(Math.Min(_ExitGroup.Value, e.Total_Amount)))
                                Case Sell_ManagerInput.EnumActivityMode.Sell_Percentage_Per_Associated_Order
                                    _CalcGroupQty = New KeyValuePair(Of String, Integer)(_ExitGroup.Key, CInt(_ExitGroup.Value * e.Total_Amount))
                                Case Sell_ManagerInput.EnumActivityMode.Sell_Remaining_Per_Associated_Order
                                    _CalcGroupQty = New KeyValuePair(Of String, Integer)(_ExitGroup.Key, _ExitGroup.Value)
                            End Select
                            ' Groups with nothing to sell, or that round down to zero, get no
                            ' order.
                            If _CalcGroupQty.Value > 0 Then
                                _Details.Add(_CalcGroupQty)
                            End If
                        Next

                        Dim _SellOrderPointAdded As Boolean = False

                        For Each _Detail In _Details
                            ' The key is split at the colon: the first part is the symbol and the
                            ' second is the entry action, which the helper turns into its exit
                            ' action.
                            Dim _Action As Abstracts.OrderBase.enumOrderAction = CType(_Detail.Key.Split(CType(":", Char))(1), Abstracts.OrderBase.enumOrderAction)
                            Dim _Symbol As String = _Detail.Key.Split(CType(":", Char))(0)
                            Dim _VirtualSellOrder As Abstracts.Order = Helper_Sell_Manager_GetVirtualSellOrder(e.AssociatedOrderInfo.AssociatedOrder, _RelatedOrder, _Action, _Symbol, _Detail.Value, e)

                            ' The flag is set before the order is placed, so it records that an
                            ' exit order was submitted, not that it was accepted.
                            _SellOrderPointAdded = True

                            e.garleDor.Order.PlaceOrder(_VirtualSellOrder)
                        Next

                        If e.Deactive_Associated_Leg Then
                            ' This runs after the exit orders are built from this same order,
                            ' so those copies keep its original price type.
                            e.AssociatedOrderInfo.AssociatedOrder.priceType = Abstracts.OrderBase.EnumPriceType.NoType_Disabled
                        End If

                        ' With Leave_Active_if_Partial_Fills_Exist set, a still-working entry leg
                        ' keeps the root order alive and forces the result to False below.
                        Dim _IgnorePartialFill As Boolean = (e.Leave_Active_if_Partial_Fills_Exist AndAlso _EntryLegPartiallyFilledLegs)

                        ' True when the root has some history and none of its legs is still
                        ' working.
                        Dim _SellOrderLegAdded As Boolean = Not _RelatedOrder.OrderHistory.Any(Function(x) x.orderStatus = Abstracts.OrderBase.EnumOrderStatus.Ready_Running_Triggered_Armed_Queued) AndAlso _RelatedOrder.OrderHistory.Any

                        ' With Close_After_Sell, the root is cancelled and success reported only
                        ' if an exit was placed or no leg is still working, unless partial fills
                        ' are being left active. Otherwise success simply means at least one exit
                        ' order was placed.
                        If e.Close_After_Sell Then
                            If _SellOrderPointAdded Or _SellOrderLegAdded Then
                                If Not _IgnorePartialFill Then
                                    e.garleDor.Order.CancelOrderInOrderQueue(_RelatedOrder)
                                    _StrategyUtilityItemStatus.Value = True
                                End If
                            End If
                        Else
                            _StrategyUtilityItemStatus.Value = _SellOrderPointAdded
                        End If

                        ' This check runs last so it overrides any True set in the branches above.
                        If _IgnorePartialFill Then
                            _StrategyUtilityItemStatus.Value = False
                        End If

                        _StrategyUtilityOutput.Add(_StrategyUtilityItemStatus)

                    Else
                        _StrategyUtilityOutput.Errors.Add("can't capture main entry order leg")
                    End If
                Else
                    _StrategyUtilityOutput.Errors.Add("can't capture main entry order leg")

                End If

                Return _StrategyUtilityOutput
        End Select

    End Function

    ''' <summary>
    ''' Builds one exit order for a symbol and quantity by copying the associated order, not the
    ''' root, so the exit keeps its account and pricing settings.
    ''' </summary>
    Private Function Helper_Sell_Manager_GetVirtualSellOrder(associatedOrder As Abstracts.Order, relatedOrder As Abstracts.Order, action As Abstracts.OrderBase.enumOrderAction, symbol As String, quantity As Integer, input As Sell_ManagerInput) As Abstracts.Order

        Dim _VirtualOrder As Abstracts.Order = associatedOrder.Copy

        ' The quote is replaced so an order copied for one symbol can exit a group in another
        ' symbol.
        _VirtualOrder.Quote = New Abstracts.Quote(symbol)

        With _VirtualOrder

            ' A fresh GUID keeps the copy from being treated as the order it came from.
            .RenewGUID()

            .orderedQuantity = quantity

            .orderAction = Abstracts.OrderBase.GetExitActionType(action)

            .OrderPointType = Abstracts.OrderBase.EnumOrderPointType.Sell_Point

            ' Symbol selection, sub-orders, cancel conditions and session are removed so the copy
            ' acts as one standalone exit for exactly this quantity.
            .DropSymbolsSelector()

            .DropSubOrders()

            .DropCancelConditions()

            .DropSession()

            ' The copy is unlinked so it is not tied to the original order's other legs.
            .IsLinked = False

        End With

        ' Converting to market removes every condition and zeroes both prices. Otherwise only
        ' custom trigger and leg conditions are removed, and the copied price type and prices are
        ' kept.
        If input.Convert_To_Market_Order Then
            _VirtualOrder.DropAllConditions()
            _VirtualOrder.priceType = Abstracts.OrderBase.EnumPriceType.Market
            _VirtualOrder.stopPrice = 0
            _VirtualOrder.limitPrice = 0
        Else
            _VirtualOrder.DropCustomTriggerInfo()
            _VirtualOrder.DropLegConditions()
        End If

        Return _VirtualOrder

    End Function

#End Region

End Class
