' Decides whether a queued or open order may proceed by checking its conditions, tests price
' triggers against live quotes, and cancels, closes or cleans up orders across the order-list,
' order-queue and prepared-order pools. ValidateCondition runs an order through expiry, share/lot
' conversion, symbol selection, cancel conditions and then leg or price conditions, dropping each
' condition group and marking the order dirty once it passes. IsPriceConditionMet rewrites special
' stop and limit price types into plain ones and reports whether the order can trade on this call,
' using ConditionPriceCheck for the quote comparison. Cancels go through
' CancelOrderWithRootOptions, which acts by pool: it marks rows, queues a cancel copy, or repeats
' the cancel. Practice-account changes are saved with SavePracticeList, and stale practice orders
' are cancelled first and then removed in one sweep per pool.
Imports garleDor.Abstracts
Imports gsCommunication
Imports garleDor.Data.DataContainers
Imports gsCommunication.LIB.ServiceModel
Imports garleDor.Core.LIB.IntraMarketSpecifics
Imports garleDor.Tools
Imports garleDor.Core.ApplicationServices
Imports garleDor.Core.Conditions
Imports garleDor.Response
Imports garleDor.Abstracts.AccountPosition
Imports System.Collections.ObjectModel
Imports garleDor.Interfaces
Imports garleDor.Properties
Imports garleDor.Core.ApplicationServices.Streamer

Namespace Core
    Partial Public NotInheritable Class OrderApplication
        Inherits BaseApplication
        Implements IAddInOrderApplicationInterface

#Region " Validate "

        ''' <summary>
        ''' Returns True when the order may go on to conversion or execution, and False when it must
        ''' wait or was cancelled. The steps run in a fixed order: expiry, share/lot conversion,
        ''' symbol selection, cancel conditions, then one of three leg or price condition paths.
        ''' Each passing group is dropped so later calls don't test it again.
        ''' </summary>
        Friend Function ValidateCondition(o As Abstracts.Order) As Boolean

            ' A missing order never validates.
            If o Is Nothing Then Return False

            '//see DEV-4304, do this before checking if has conditions attached
            '//Note, the following order will still have failed conditions and could be queued by global or custom conditions - check RootConditionsBehavior
            '//Using UseExpires will mean when the order expires it will get cancelled, a similar CleanUpStalePracticeOrders will cleanup practice orders because UseExpire is not applied to practice orders
            If (o.UseExpires AndAlso o.IsExpired(Master.GetCurrentTime) AndAlso o.CanCancel) Then

                '//dont kill all children, let on raice cancel decide
                If (Not o.IsFolder OrElse o.LastAssociatedOrderStatus <> OrderBase.EnumOrderStatus.AllOrdersCancelledByConditions) _
                    Then

                    '//DEV-3723 unable to replace order because the order automatically cancels after a certain period of time
                    o.CancelByCondition()
                    ' The cancelled order is marked dirty so the status change is picked up as a
                    ' modified item.
                    o.MarkIsDirty()
                    ' Records that at least one order was cancelled by conditions on this pass.
                    HasCancelAllOrdersCancelledByConditions = True

                    ' An expired order that was just cancelled stops here, so none of its
                    ' conditions are evaluated.
                    Return False
                End If
            End If

            If o.RequiresSharesLotsConversion Then  '//This requires a quote, but doesnt check if entering or not
                ' Conversion may fail to clear the flag. The order then fails validation on this
                ' pass and is tried again on the next one.
                ConvertSharesLots(o)
                ' If the conversion did not clear the flag, the order waits and fails validation
                ' for this pass.
                If o.RequiresSharesLotsConversion Then Return False
            End If

            ' Orders with no real conditions pass at once, so everything below applies only to
            ' conditional orders.
            If Not o.HasAnyRealConditions Then Return True

            ' Stays True only if no condition group below sets it to False. The value of the last
            ' group checked is what the function returns.
            Dim canConvert As Boolean = True

            If o.HasSelectionSymbols Then
                ' Symbol selection must succeed before any condition group is read. An invalid
                ' selection ends validation with False.
                Dim res2 As MarketConditionStatus = SymbolSelector(o)
                canConvert = res2.Valid
                If Not canConvert Then Return canConvert
            End If

            '//we always check cancel conditions first
            If o.HasRealCancelConditions Then  '//SELL AAPL 500 @$100
                ' For cancel conditions, a Valid result means the cancel trigger was met, not that
                ' the order may trade.
                Dim res As MarketConditionStatus = ConditionsCheck(o, MarketCondition.EnumGroupType.C_CancelConditions)
                canConvert = res.Valid
                If canConvert Then
                    '//this part is similar to singles - The buy robo order is canceled before any legs can be filled. SEE DEV-1872 (bug)    
                    If o.CanCancel Then '//not already cancelled
                        ' The cancel trigger fired on an order that can still be cancelled. It is
                        ' cancelled by condition and validation ends with False.
                        o.CancelByCondition()
                        o.MarkIsDirty()
                        HasCancelAllOrdersCancelledByConditions = True
                        Return False
                    Else
                        ' The order can no longer be cancelled, so its cancel conditions are
                        ' dropped to stop them being retested. Evaluation then continues to the
                        ' leg or price conditions with canConvert still True.
                        o.DropCancelConditions()
                        o.MarkIsDirty()
                    End If
                End If
            End If

            If o.HasLegConditionsWithOrOperator Then

                ' OR leg conditions: group A is tried first. If A passes, every condition is
                ' dropped and the order becomes a market order unless it is a limit type.
                Dim res As MarketConditionStatus = ConditionsCheck(o, MarketCondition.EnumGroupType.A_PriceConditions)

                canConvert = res.Valid
                If canConvert Then
                    o.DropAllConditions() '//RISK, droping cancel conditions is wrong - if the symbol succeeded really, we should just let condition fail and wait for the price to be removed - should the cancel condition win out ?
                    o.MarkIsDirty()

                    ' This happens only on the group A success path. A group B success below drops
                    ' conditions but leaves the price type as it is.
                    o.ConvertToMarketOrderIfIsNotLimitType()
                    Return canConvert
                Else

                    '//DEV-2878, a condition may have returned false result
                    If res.Has_Not_Error Then
                        Return False    '//a false condition, do not convert 
                    ElseIf Not res.Has_And_Error Then 'True , check A or B

                        ' Reached only when group A reported neither a Not error nor an And error,
                        ' so group B acts as the second side of "A or B". When an And error was
                        ' reported, canConvert keeps A's False and the function returns False at
                        ' the end.
                        canConvert = ConditionsCheck(o, MarketCondition.EnumGroupType.B_PriceConditions).Valid
                    End If
                    ' Group B passed: the conditions are dropped, but unlike the group A path the
                    ' order is not converted to a market order.
                    If canConvert Then
                        o.DropAllConditions()
                        o.MarkIsDirty()
                        Return canConvert
                    End If

                End If

            ElseIf o.HasRealLegConditions Then '//AND( buy goog at $500 and sell aapl at 100 ), "AND" has different behavior
                ' AND legs: group A must pass as a whole. On success the leg and cancel conditions
                ' are dropped, and any price conditions stay on the order.
                canConvert = ConditionsCheck(o, MarketCondition.EnumGroupType.A_PriceConditions).Valid
                If canConvert Then
                    'now drop the cancel conditions with symbol condition that failed 
                    o.DropLegConditions()
                    o.DropCancelConditions()
                    o.MarkIsDirty()
                End If

            Else
                ' No leg conditions at all, so only group B price conditions decide. On success
                ' the leg and price conditions are dropped.
                canConvert = ConditionsCheck(o, MarketCondition.EnumGroupType.B_PriceConditions).Valid
                If canConvert Then
                    o.DropLegConditions()
                    o.DropPriceConditions()
                    o.MarkIsDirty()
                End If
            End If

            ' Holds the result of the last group checked, or True when the order had cancel
            ' conditions only and they did not fire.
            Return canConvert

        End Function

        '//===========================

        Private Function ConditionsCheck(A As Order, type As MarketCondition.EnumGroupType) As MarketConditionStatus

            ' Robot orders pass the Robot application's IgnoreGlobalConditionForRobots setting as
            ' UseGlobal. All other orders pass False, which means global conditions are always
            ' checked for them.
            Return If(A.IsRobotOrder, ConditionsCheck(A, Master.Applications.Robot.IgnoreGlobalConditionForRobots, type), ConditionsCheck(A, False, type))

        End Function

        Private Function ConditionsCheck(A As Order, UseGlobal As Boolean, type As MarketCondition.EnumGroupType) As MarketConditionStatus

            ' Only queued or Open orders are evaluated. Any other status returns a status that
            ' carries an error and checks no conditions.
            Dim IsQueued = A.IsQueued OrElse A.orderStatus = OrderBase.EnumOrderStatus.Open
            Dim res As New MarketConditionStatus
            If IsQueued = False Then
                res.Errors.Add("Order not open or queued ")
                Return res

            End If

            ' Global conditions are checked only when UseGlobal is False, and they are checked
            ' before the order's own conditions. Any global error is returned at once, without the
            ' order's conditions being looked at.
            If Not UseGlobal Then   '//robot has its own global settings for below, this switch is for price conditions hence the extra check
                '//note global conditionals only for entering trades
                res = Master.Applications.Conditions.GetGlobalConditionStatus(A.Quote, A.IsEnteringTrade, Master.DataSourceContext.Route)
                If res.HasErrors Then Return res

            End If

            ' When the order has conditions in the requested group, their status replaces the
            ' global result, and the "ROOT" argument labels this as the top-level evaluation.
            If A.HasRealConditions(type) Then Return Master.Applications.Conditions.GetConditionStatus(New MarketConditonRequestArgument(A.GetConditions(type), A.Quote, Master.DataSourceContext.Route, A, "ROOT"))

            ' No conditions in this group: the global status is returned, or an empty status when
            ' globals were skipped.
            Return res

        End Function

        ''' <summary>
        ''' The configured hour count is forced negative whatever its sign, so a setting of 24 or
        ''' -24 both give a cutoff of now minus 24 hours. An order-list row is stale when it belongs
        ''' to a practice account, was placed before the cutoff, and is not Open. The cutoff uses
        ''' the local clock, not Master.GetCurrentTime.
        ''' </summary>
        Friend Function IsStalePracticeOrderInOrderlist(l As OrderBase) As Boolean
            Dim hours = Math.Abs(Master.Applications.Config.Practice_Account.Practice_Order_is_Stale_After_X_Hours) * -1

            Return l.IsPracticeAccount AndAlso
                   l.orderPlacedTime < Now.AddHours(hours) AndAlso
                   l.orderStatus <> OrderBase.EnumOrderStatus.Open
        End Function

        ''' <summary>
        ''' Uses the same cutoff as the order-list test. Here a practice order is stale only while
        ''' its status is Queued_Valid_Conditions_Executing.
        ''' </summary>
        Friend Function IsStalePracticeOrderInOrderQue(l As OrderBase) As Boolean

            Dim hours = Math.Abs(Master.Applications.Config.Practice_Account.Practice_Order_is_Stale_After_X_Hours) * -1

            Return l.IsPracticeAccount AndAlso
                    l.orderPlacedTime < Now.AddHours(hours) AndAlso
                   l.orderStatus = OrderBase.EnumOrderStatus.Queued_Valid_Conditions_Executing

        End Function

        ''' <summary>
        ''' Cancels stale practice orders in every account pool of the given sub-type. Removal and
        ''' saving are left until after all cancels.
        ''' </summary>
        Private Sub ManagePracticeOrdersStale(s As Data.DataContainers.DataPoolManager.EnumServicesSubTypes)
            Dim HasStaleOrders As Boolean
            ' The pools for this sub-type come back as key/value pairs, and each value is one pool
            ' that can be filtered with GetAllByInCondition.
            Dim pools = Master.DataManager(s)
            Select Case s
                Case Data.DataContainers.DataPoolManager.EnumServicesSubTypes.OrderList

                    ' In order-list pools both stale tests run, so a row is cancelled if it is
                    ' stale under either the order-list rule or the queue rule.
                    ToList(pools).ForEach(Sub(x)
                                              x.Value.GetAllByInCondition(AddressOf IsStalePracticeOrderInOrderlist).ForLoopSafe(Sub(o)

                                                                                                                                    CancelOrder(CType(o, Abstracts.OrderBase))
                                                                                                                                    HasStaleOrders = True

                                                                                                                                    '//practice orders going straight into que and cancel afte 2 sec may be correct 
                                                                                                                                End Sub)
                                              x.Value.GetAllByInCondition(AddressOf IsStalePracticeOrderInOrderQue).ForLoopSafe(Sub(o)
                                                                                                                                   CancelOrder(CType(o, Abstracts.OrderBase))
                                                                                                                                   HasStaleOrders = True
                                                                                                                               End Sub)
                                          End Sub)
                Case Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Order_Que

                    ToList(pools).ForEach(Sub(x)
                                              ' Queue pools are filtered with
                                              ' IsStalePracticeOrderInOrderlist. The matches are
                                              ' copied to a list first, so the cancel calls run
                                              ' over a fixed set.
                                              Dim ques = x.Value.GetAllByInCondition(AddressOf IsStalePracticeOrderInOrderlist).ToList
                                              ques.ForEach(Sub(o)
                                                                   CancelOrder(CType(o, Abstracts.OrderBase))
                                                                   HasStaleOrders = True
                                                               End Sub)
                                              'cancels a large order, but because of the way your cleaning it immediately, the cancel doesnt allow enough time to let all the orders cancel before the next part executes
                                          End Sub)

            End Select

            '//cant keep calling this after every cancel
            If HasStaleOrders Then
                ' For practice order-list rows and for queue entries, cancellation only marks
                ' items for removal. This single sweep per pool removes them, and the list is then
                ' saved once instead of after each cancel.
                ToList(pools).ForEach(Sub(rr) rr.Value.RemoveAllByMarkedForRemoval())
                SavePracticeList(s)

            End If

        End Sub
        ''' <summary>
        ''' Does nothing unless automatic clean-up is enabled in the practice-account config.
        ''' Order-list pools are processed before queue pools, and zero-quantity positions are
        ''' deleted afterwards for practice accounts only.
        ''' </summary>
        Friend Sub CleanUpStalePracticeOrders()
            If Not Master.Applications.Config.Practice_Account.Auto_Clean_Up_Stale_Orders Then Return

            ManagePracticeOrdersStale(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.OrderList)
            ManagePracticeOrdersStale(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Order_Que)

            For Each s In Master.DataManager(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.AccountPositions)

                If AccountBase.IsPracticeAccount(s.Key) Then
                    DeleteAccountPositionsWithZeroQuantity(s.Key)
                End If
            Next
        End Sub
        Friend Sub ProcessPracticeOrdersPendinginOrderList(accountID As String)

            Try
                ' Each order-list item of the account is passed to
                ' StartPracticeOrderThroughMunger. Any exception that reaches this handler is
                ' discarded, including one raised for an account with no pool.
                Master.DataManager.PoolOfOrderList(accountID).Items.ForLoopSafe(New Action(Of BaseAbstract)(AddressOf StartPracticeOrderThroughMunger))
            Catch
            End Try
        End Sub

#End Region

        Public Sub RemoveFromOrderList(o As OrderList)
            ' Delegates to the GUID overload using the row's own GUID and account.
            RemoveFromOrderList(o.ItemGUID, o.accountID)
        End Sub
        Public Sub RemoveFromOrderList(eItemGUID As String, Accountid As String)
            ' Removes the row from that account's order-list pool and then saves the order-list
            ' sub-type for practice accounts.
            Master.DataManager.PoolsByAccount(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.OrderList, Accountid).
            RemoveByItemGUID(eItemGUID)
            SavePracticeList(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.OrderList)
        End Sub

        Public Function RequiresReallocation(o As Order) As Boolean

            ' With order distribution turned off in config, no order is ever split.
            If Not Master.Applications.Config.Order.Use_Order_Distribution Then Return False

            ' True only when the quantity is strictly above the limit. For example, a limit of 100
            ' with 250 ordered gives True, and 100 ordered gives False.
            Return o.orderedQuantity > GetLimit(o)

        End Function
        Public Function GetLimit(o As Order) As Integer

            ' Options are limited in lots and stocks in shares. The config override decides
            ' whether the config value or the primary provider's value is used.
            If o.Quote.IsOption Then
                If Master.Applications.Config.Order.Override_Brokers_Quantity_Limits Then

                    Return Master.Applications.Config.Order.Option_Lot_Reallocation_Limit
                Else
                    Return Master.PrimaryProvider.Option_Lot_Reallocation_Limit
                End If
            End If

            If Master.Applications.Config.Order.Override_Brokers_Quantity_Limits Then

                Return Master.Applications.Config.Order.Stock_Shares_Reallocation_Limit

            End If

            Return Master.PrimaryProvider.Stock_Shares_Reallocation_Limit
        End Function

        Friend Sub CancelAllOrder(s As Data.DataContainers.DataPoolManager.EnumServicesSubTypes, l As ObservableCollection(Of BaseAbstract))
            ' Prepared orders have nothing to cancel with a broker. Each one is removed from its
            ' own account's prepared pool, and the sub-type is saved once at the end.
            If s = Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Prepared_Orders Then
                ' The collection is copied with ToList before the loop, so removals don't change
                ' the sequence being walked.
                ToList(l).ForEach(New Action(Of BaseAbstract)(Sub(o)

                                                                  Master.DataManager.PoolOfPreparedOrders(DirectCast(o, Abstracts.Order).accountID).RemoveByItemGUID(DirectCast(o, Abstracts.Order))

                                                              End Sub))
                SavePracticeList(s)
            Else
                ToList(l).ForEach(New Action(Of BaseAbstract)(Sub(o)
                                                                  ' Every other sub-type goes through CancelOrder one
                                                                  ' item at a time. Each call chooses the order-list
                                                                  ' or queue path from the item's runtime type.
                                                                  CancelOrder(CType(o, Abstracts.OrderBase))
                                                              End Sub))
            End If
        End Sub

        Friend Shared Function GetCloseOrder(o As OrderBase) As OrderBase

            ' Works on a copy, so the order passed in keeps its action, term and price type.
            Dim closeOrder = CType(o.Copy, OrderBase)

            With closeOrder

                ' The closing side is the reverse of the action that would enter a position of
                ' this quote and position type, so a long position gets its selling action.
                .orderAction = OrderBase.GetReverseActionType(Abstracts.Order.GetEnteringOrderAction(closeOrder.Quote, closeOrder.AccountPositionType))

                ' The close goes out as a market order with the market-on-close term.
                .orderTerm = OrderBase.EnumOrderTerm.OnMOC
                .priceType = OrderBase.EnumPriceType.Market
                ' A new GUID keeps the close order from colliding with the order it was copied
                ' from in the pools.
                .ReIssueGUID()
            End With
            Return closeOrder
        End Function

        Friend Sub CloseOrder(o As OrderBase, StripRobotInfo As Boolean)
            If o Is Nothing Then Return
            ' Robot and custom-trigger data are stripped from the order passed in, not from a
            ' copy. The caller's order is changed, and the close copy made afterwards carries none
            ' of that data.
            If StripRobotInfo Then

                With o
                    .RemoveRobotInfo()
                    .DropCustomTriggerInfo()
                End With
            End If

            PlaceOrder(CType(GetCloseOrder(o), Order))

        End Sub
        Friend Sub CloseOrder(o As OrderBase)
            CloseOrder(o, False)
        End Sub

        Public Function CancelOrderInOrderQueueByOrderID(AccountID As String, ItemGUID As String) As BasicResponse
            ' Looks the order up in the account's queue. A missing entry produces an error
            ' response that names the account and GUID, and no cancel is attempted.
            Dim queued As Order = GetOrderQueueItem(AccountID, ItemGUID)
            If queued Is Nothing Then
                Dim res As New BasicResponse
                res.Errors.Add(String.Format("No Order found with ACCT# {0} & ItemGUID {1}.", AccountID, ItemGUID))
                Return res
            End If
            Return CancelOrder(CType(queued, OrderBase))
        End Function

        Public Function CancelOrder(o As OrderBase) As BasicResponse
            Return CancelOrder(o, True)
        End Function
        ''' <summary>
        ''' The pool is picked from the runtime type: OrderList rows use the order-list path and
        ''' everything else uses the queue path. Exceptions are added to the response instead of
        ''' being thrown.
        ''' </summary>
        Public Function CancelOrder(o As OrderBase, CancelRootToo As Boolean) As BasicResponse
            Dim res As New BasicResponse
            Dim s As Data.DataContainers.DataPoolManager.EnumServicesSubTypes = Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Order_Que
            If TypeOf (o) Is OrderList Then s = Data.DataContainers.DataPoolManager.EnumServicesSubTypes.OrderList
            Try
                res = CancelOrderWithRootOptions(o, s, CancelRootToo)
            Catch ex As Exception
                res.Errors.Add(ex)
            End Try
            Return res

        End Function
        '//===========================
        Friend Function CancelOrder(o As OrderBase, s As Data.DataContainers.DataPoolManager.EnumServicesSubTypes) As BasicResponse
            ' Cancels the root as well, the same default used by the public single-argument
            ' overload.
            Return CancelOrderWithRootOptions(o, s, True)
        End Function
        ''' <summary>
        ''' Returns a response whose Errors holds the reason when nothing was done. An empty
        ''' response covers both a completed cancel and an order that was only marked for removal.
        ''' </summary>
        Friend Function CancelOrderWithRootOptions(o As OrderBase, s As Data.DataContainers.DataPoolManager.EnumServicesSubTypes, CancelRootToo As Boolean) As BasicResponse
            Dim res As New BasicResponse
            If o Is Nothing Then

                res.Errors.Add("CancelOrder : Order is nothing")
                Return res
            End If

            ' Orders that can't be cancelled are rejected, except in the queue pool, which goes on
            ' to the checks below. The numeric status is added to the error text.
            If Not o.CanCancel And s <> Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Order_Que Then
                res.Errors.Add("CancelOrder : Can't cancel order : " & CInt(o.orderStatus))
                Return res
            End If

            '//4608 bug
            If o.orderStatus = OrderBase.EnumOrderStatus.Cancelled Then
                ' The order is already cancelled. Practice order-list rows and all queue entries
                ' are only marked for removal, and live order-list rows are left alone.
                Select Case s
                    Case Data.DataContainers.DataPoolManager.EnumServicesSubTypes.OrderList
                        If o.IsPracticeAccount Then o.MarkForRemoval()
                    Case Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Order_Que
                        o.MarkForRemoval()
                End Select
                Return res
            End If

            '//DEV-3723 unable to replace order because the order automatically cancels after a certain period of time
            If Not o.CanCancel AndAlso o.CancelledOrderBehavior <> OrderBase.EnumCancelledOrderBehavior.Repeat Then
                ' The order is not cancellable and not set to repeat. An Order that is already
                ' cancelled is marked for removal once, and nothing is sent.
                If (TypeOf o Is Abstracts.Order) AndAlso o.IsCancelled AndAlso Not o.MarkedForRemoval Then o.MarkForRemoval()
                Return res
            End If

            Dim request As OrderBase = Nothing
            ' Repeat behaviour sets the new behaviour to Repeat instead of PauseAndPlayLater in
            ' both branches below.
            Dim RepeatTheSameOrderAgain = o.CancelledOrderBehavior = OrderBase.EnumCancelledOrderBehavior.Repeat
            Select Case s
                Case Data.DataContainers.DataPoolManager.EnumServicesSubTypes.OrderList
                    If o IsNot Nothing Then

                        '//if practice acct, only send in awaiting validcond status to que subscription, que subscription Of cancelled status can be cancelled
                        '//Master shouldn't have practice orders in que, so no need to update awaitingvalid status in que
                        If o.IsPracticeAccount Then

                            ' The practice row itself is requested to cancel and marked for
                            ' removal, and no copy is made. The sweep in ManagePracticeOrdersStale
                            ' or a later removal takes it out of the pool.
                            With o
                                .RequestCancel()    '//should remain in orderlist to keep its status, or it will be wiped out with new order
                                .MarkForRemoval()

                            End With

                            ' A root cancel that isn't a repeat goes through SubOrderOnlyOne, and
                            ' the row pauses for later play. Otherwise it is set to repeat.
                            If CancelRootToo AndAlso Not RepeatTheSameOrderAgain Then
                                'bypass the copy
                                SubOrderOnlyOne(o)
                                o.CancelledOrderBehavior = OrderBase.EnumCancelledOrderBehavior.PauseAndPlayLater
                            Else
                                o.CancelledOrderBehavior = OrderBase.EnumCancelledOrderBehavior.Repeat
                            End If
                            '//dont do a copy on the root order for practice order
                            ProcessOrderResponse(CType(o, OrderList), o, Nothing)
                        Else

                            ' Live orders stay as they are. A cancel-requested copy is placed in
                            ' the Order_Que_Cancel pool with the chosen behaviour set on the copy
                            ' only.
                            request = CType(o.Copy(), OrderBase)
                            request.RequestCancel()

                            If CancelRootToo AndAlso Not RepeatTheSameOrderAgain Then
                                request.CancelledOrderBehavior = OrderBase.EnumCancelledOrderBehavior.PauseAndPlayLater
                            Else
                                request.CancelledOrderBehavior = OrderBase.EnumCancelledOrderBehavior.Repeat
                            End If
                            'send a request to CancelOrder
                            AddToPool(request,
                                                  Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Order_Que_Cancel)
                        End If
                    End If
                Case Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Order_Que

                    ' Queue entries are handed to RepeatCancelSameOpenOrder, which is also how
                    ' non-cancellable queue entries that passed the first check are handled.
                    RepeatCancelSameOpenOrder(CType(o, Order))

                Case Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Prepared_Orders
                    ' Prepared orders are only removed from the account's prepared pool.
                    Master.DataManager.PoolsByAccount(s, o.accountID).RemoveByItemGUID(o.ItemGUID)

            End Select

            ' The practice list is saved for practice accounts and for prepared orders, so live
            ' order-list and queue cancels are not saved here.
            If o.IsPracticeAccount OrElse s = Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Prepared_Orders Then SavePracticeList(s)
            Return res

        End Function

        Private Function CanExecuteLimit(A As OrderBase, B As Quote) As Boolean

            ' A limit is checked against bid, ask and last trade with the limit-style rules in
            ' ConditionPriceCheck (G = True).
            Return ConditionPriceCheck(A.IsEnteringTrade, A.IsSoldShort, Convert.ToSingle(A.limitPrice), Convert.ToSingle(B.bid), Convert.ToSingle(B.ask), Convert.ToSingle(B.lastTrade), True)
        End Function

        ' A trailing order, buy or sell, is checked against its trail condition price; any other stop
        ' order against the last trade.
        Private Function CanExecuteStop(A As OrderBase, B As Quote) As Boolean
            Dim res As Boolean

            If A.IsTrailing Then
                ' The trail trigger is refreshed from the quote before the comparison. The trail
                ' condition price is then used as bid, ask and last together.
                A.SetTrailTriggerPrice(B)
                Dim f = Convert.ToSingle(A.GetTrailConditionPrice(B))
                res = ConditionPriceCheck(A.IsEnteringTrade, A.IsSoldShort, Convert.ToSingle(A.triggerPrice), f, f, f, False)
            Else

                ' Non-trailing stops compare the stop price with the last trade in all three price
                ' slots.
                res = ConditionPriceCheck(A.IsEnteringTrade, A.IsSoldShort, Convert.ToSingle(A.stopPrice), Convert.ToSingle(B.lastTrade), Convert.ToSingle(B.lastTrade), Convert.ToSingle(B.lastTrade), False)
            End If

            Return res
        End Function

        Private Function CanExecuteMarket(A As OrderBase) As Boolean

            ' Market-style orders are never held back by price.
            Return True
        End Function

        ''' <summary>
        ''' Returns True only when the order can trade now. Several special price types are
        ''' rewritten into plainer ones and return False, so the plain type is evaluated on a later
        ''' call.
        ''' </summary>
        Friend Function IsPriceConditionMet(o As OrderBase) As Boolean

            If o Is Nothing Then Return False
            Dim res As Boolean
            ' An Order that still carries price conditions is never executable here.
            ' ValidateCondition drops price conditions once they pass.
            If TypeOf o Is Abstracts.Order AndAlso CType(o, Abstracts.Order).HasPriceConditions Then Return False

            If o.HasCustomTrigger Then

                Dim args = New MarketConditonRequestArgument(CType(o, Abstracts.Order)) With
                                  {
                                  .Order = CType(o, Abstracts.Order),
                                  .RobotGUID = o.RobotGUID,
                                  .IsEntering = o.IsEnteringTrade,
                                  .ContextRoute = Master.DataSourceRoute
                                  }
                ' The strategy's custom trigger alone decides. On success the order becomes a
                ' market order and the trigger is dropped, so later calls take the market path.
                res = Master.Applications.Strategy.GetCustomTriggerResult(o.CustomTrigger, o, args).PriceConditionMet
                If res Then
                    With o
                        .priceType = OrderBase.EnumPriceType.Market
                        .DropCustomTriggerInfo()
                    End With
                End If
                Return res
            End If

            ' The quote is fetched or registered under the order's ItemGUID. Until its data is
            ' ready, no price type can pass.
            Dim Quote = Master.DataManager.GetQuoteOrAdd(o.Quote, o.ItemGUID)

            If Not Quote.IsDataReady Then
                Return False
            End If

            ' Market and pass-through types, and advanced option types through CanExecuteMarket,
            ' pass as soon as the quote is ready.
            If o.IsMarketPriceType Then Return True

            If o.IsAdvancedOptionPriceType Then
                Return CanExecuteMarket(o)
            End If

            If o.priceType = OrderBase.EnumPriceType.PassThrough Then Return True

            ' When the stop side triggers, the order becomes a plain Limit. It still returns False
            ' and is handled as a Limit on a later call.
            If o.priceType = OrderBase.EnumPriceType.TrailStopLimit Then
                If CanExecuteStop(o, Quote) Then
                    o.priceType = OrderBase.EnumPriceType.Limit

                End If

                Return False
            End If

            If o.IsStopPriceType Then

                If o.IsSpecialStopPriceType Then
                    Select Case o.priceType
                        Case OrderBase.EnumPriceType.StopAtTop

                            ' Trigger conditions are attached at the stop price. The limit is the
                            ' stop plus the offset: with a stop of 50, a Value offset of 0.5 gives
                            ' 50.5, and a percent offset of 2 gives 50 + 1 = 51. The order then
                            ' becomes TrailStopLimit.
                            Abstracts.Order.AttachTriggerConditionsBase(CType(o, Abstracts.Order), Abstracts.Order.ConvertEnumTriggerType(CType(o, Abstracts.Order).priceType), Quote, o.stopPrice, o.IsSoldShort)
                            Dim price = o.stopPrice

                            price += If(o.TrailByType = OrderBaseSupersub.EnumTrailByType.Value, o.VariablePriceOffset, (price * (o.VariablePriceOffset / 100)))

                            With o
                                .limitPrice = price
                            End With
                            o.priceType = OrderBase.EnumPriceType.TrailStopLimit

                            Return False
                        Case OrderBase.EnumPriceType.TrailStop
                            ' Trailing stops pass without a price check.
                            Return True

                        Case OrderBase.EnumPriceType.SyntheticStop, OrderBase.EnumPriceType.SyntheticStopLimit
                            Dim price As Decimal

                            ' A trigger price of -1 means none is available yet, and the order
                            ' waits.
                            price = GetTriggerPrice(o, Quote)
                            If price = -1 Then Return False

                            ' The offset trigger price becomes both the stop and the limit. For
                            ' example, a trigger of 20 with a 5 percent offset gives 21 for both,
                            ' and the order becomes TrailStopLimit.
                            price += If(o.TrailByType = OrderBaseSupersub.EnumTrailByType.Value, o.VariablePriceOffset, (price * (o.VariablePriceOffset / 100)))

                            With o
                                .priceType = OrderBase.EnumPriceType.TrailStopLimit
                                .stopPrice = price
                                .limitPrice = price
                            End With

                            Return False

                        Case Else
                            ' Other special stops take their final stop from the trigger price. An
                            ' Order gets trigger conditions attached, becomes a market order with
                            ' zeroed prices, and returns False. Other OrderBase types become
                            ' TrailLimit and go on to the stop check.
                            Dim price = GetTriggerPrice(o, Quote)
                            If price = -1 Then Return False
                            o.stopPrice = o.GetFinalStopPrice(price, o)
                            If TypeOf o Is Abstracts.Order Then

                                Abstracts.Order.AttachTriggerConditionsBase(CType(o, Abstracts.Order), Abstracts.Order.ConvertEnumTriggerType(CType(o, Abstracts.Order).priceType), Quote, o.stopPrice, o.IsSoldShort)
                                With o
                                    .priceType = OrderBase.EnumPriceType.Market
                                    .stopPrice = 0
                                    .limitPrice = 0
                                End With

                                Return False
                            Else
                                o.priceType = OrderBase.EnumPriceType.TrailLimit
                            End If

                    End Select
                End If

                Return CanExecuteStop(o, Quote)

            End If

            If o.IsLimitPriceType Then

                If o.IsSpecialLimitPriceType Then
                    ' A special limit is rewritten to a plain Limit at the final limit price, with
                    ' the stop and trail prices cleared. A trigger of -1 means the order waits.
                    Dim price = GetTriggerPrice(o, Quote)
                    If price = -1 Then Return False
                    With o
                        .limitPrice = o.GetFinalLimitPrice(price, o)
                        .priceType = OrderBase.EnumPriceType.Limit
                        .stopPrice = 0
                        .trailPrice = 0
                    End With
                End If

                ' Root limit orders and live-account child limits always pass; only practice
                ' order-list rows (an OrderList is an Order too) are simulated against the quote.
                If TypeOf o Is Abstracts.Order AndAlso Not TypeOf o Is OrderList Then
                    'root limits are always tradeable
                    Return True
                Else

                    If o.IsPracticeAccount Then
                        Return CanExecuteLimit(o, Quote)
                    Else
                        Return True  'allow brokers to handle actual logic to trade
                    End If

                End If

            End If

            ' No price type matched, so the order can't trade.
            Return False
        End Function

        ''' <summary>
        ''' G selects limit-style rules when True and stop-style rules when False. A chooses the
        ''' entering or exiting branch, and B swaps the comparison side.
        ''' </summary>
        Private Function ConditionPriceCheck(A As Boolean, B As Boolean, C As Single, D As Single, E As Single, F As Single,
                                             G As Boolean) As Boolean

            '//A: Enter / exit, B: Sell/ buy, C:L/ T / S value, D: Bid / Trace price, E: ask / trace price, F: last / trace price, 'G: Buy / sell condition
            If A Then
                ' condition for trailing buy stop order
                If G Then
                    ' Entering with limit rules: a normal buy passes when the price is at or above
                    ' the ask, for example a limit of 10.05 against an ask of 10.00. When B is
                    ' set, it passes at or below the bid. The equality terms also pass a price
                    ' that matches the last trade and one of bid or ask.
                    Return If(B, (C <= D OrElse (C = E AndAlso C = F) Or (C = D AndAlso C = F)), (C >= E OrElse (C = D AndAlso C = F) Or (C = E AndAlso C = F)))
                Else
                    ' Entering with stop rules: the stop passes at or below D when B is False, and
                    ' at or above E when B is True. The trailing and last-trade callers pass the
                    ' same value in D, E and F.
                    Return If(B, (C >= E), (C <= D))

                End If
            Else
                ' condition for trailing sell stop order
                If G Then
                    ' Exiting with limit rules mirrors entering: a normal sell passes when the
                    ' price is at or below the bid, for example a limit of 20 against a bid of
                    ' 20.10. When B is set, it passes at or above the ask.
                    Return If(B, (C >= E OrElse (C = D AndAlso C = F) Or (C = E AndAlso C = F)), (C <= D OrElse (C = E AndAlso C = F) Or (C = D AndAlso C = F)))
                Else
                    ' Exiting with stop rules reverses the entering stop comparisons: at or above
                    ' D when B is False, and at or below E when B is True.
                    Return If(B, (C <= E), (C >= D))

                End If
            End If

        End Function

#Region " Account Positions using Order "
        Public Function GetAccountPositionsBySymbolUsingRootOrder(accountID As String, RootOrder As Order) As Generic.List(Of AccountPosition)
            Dim symbols As New List(Of Tuple(Of String, EnumLongShort))
            ' Only history entries of type AccountPositionCounter add to the list, each one as a
            ' symbol and long/short pair.
            RootOrder.OrderHistory.ForEach(Sub(o)

                                               If o.Type = OrderHistoryReference.EnumSpinOffType.AccountPositionCounter Then
                                                   symbols.Add(o.GetEnumSpinOff(Of Tuple(Of String, EnumLongShort)))
                                               End If

                                           End Sub)

            ' A root order with no counter entries returns an empty list without reading the
            ' position pool. Otherwise positions are looked up under RootOrder.accountID.
            If symbols.Count = 0 Then
                Return New List(Of AccountPosition)
            Else
                Return GetAccountPositionsBySymbol(RootOrder.accountID, symbols)
            End If

        End Function

        Public Function GetAccountPositionsBySymbol(accountID As String, p As Generic.List(Of Tuple(Of String, EnumLongShort))) As Generic.List(Of AccountPosition)

            Try
                ' Keeps non-option positions whose symbol and side pair is in p. Tuple.Create
                ' compares by value, so equal symbol and side match. Any exception returns an
                ' empty list.
                Return ToList(Of AccountPosition)(Master.DataManager.PoolOfAccountPositions(accountID).Items.Where(
                                    Function(b)
                                        Return CType(b, AccountPosition).Quote.IsOption = False AndAlso
                                               p.Contains(Tuple.Create(CType(b, AccountPosition).GetQuoteAsSymbol, CType(b, AccountPosition).LongShort))
                                    End Function).Cast(Of AccountPosition)())

            Catch
                Return New List(Of AccountPosition)
            End Try

        End Function

        Friend Function GetCounterAccountPositions(o As Abstracts.OrderBase) As IEnumerable(Of BaseAbstract)
            Try
                ' Returns the account's positions that FindRootCounterPosition matches to the
                ' order. On an exception it returns Nothing, not an empty list, so callers must
                ' handle Nothing.
                Return ToList(Master.DataManager.PoolOfAccountPositions(o.accountID).Items.Where(Function(p) FindRootCounterPosition(p, o)))
            Catch
                Return Nothing
            End Try
        End Function

#End Region
    End Class
End Namespace
