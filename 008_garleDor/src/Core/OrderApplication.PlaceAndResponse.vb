Imports System.Collections.ObjectModel
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Core.TradeDeskBaseClasses
Imports garleDor.Data.DataContainers
Imports garleDor.Interfaces
Imports garleDor.Linx.Client.Interfaces
Imports garleDor.Linx.Server.BaseClasses
Imports garleDor.LinxSerialization.FIX44.Model.OrderBookMessages.NewOrderMessages
Imports garleDor.Response
Imports garleDor.Utility

Namespace Core

    Partial Public NotInheritable Class OrderApplication : Inherits BaseApplication : Implements IAddInOrderApplicationInterface

        Friend Sub AddToQue(o As Order)
            o.TimeStamp()
            ' Prepared orders go only to the prepared pool and are never split or queued for
            ' execution.
            If o.orderStatus = OrderBase.EnumOrderStatus.Prepared Then
                ProcessOrderReadyToBeExecuted(o, DataPoolManager.EnumServicesSubTypes.Prepared_Orders)
                Return
            End If

            ' Root orders are never split. Only child orders that need reallocation are.
            Dim parentOrderOnly = (o.IsRootOrder = False AndAlso RequiresReallocation(o))
            If parentOrderOnly = True Then
                Dim RootOrder = GetRootOrder(o)
                Dim parentQty = o.orderedQuantity
                Dim cnt As Integer
                If RootOrder IsNot Nothing Then
                    ' The unsplit order leaves the root's history before the chunks are added, so
                    ' the root tracks each chunk but not the whole quantity a second time.
                    RootOrder.RemoveHistoryItem(o)
                End If
                ' Splits the order into chunks no larger than GetLimit. For example, 2500 with a
                ' limit of 1000 queues 1000, 1000 and 500. Each pass subtracts the chunk size, so
                ' the loop ends only when GetLimit returns a positive amount.
                Do While parentQty > 0
                    'root order will not be executable
                    Dim clone = o.Copy()
                    clone.orderedQuantity = Math.Min(parentQty, GetLimit(clone))
                    ' The first chunk keeps the original GUID and order ID. Every later chunk gets
                    ' a new GUID and client ID, so no two queued chunks share an identity.
                    If cnt > 0 Then
                        clone.RenewGUID()
                        clone.orderId = ionClientID()
                    End If
                    cnt += 1
                    parentQty -= clone.orderedQuantity
                    If RootOrder IsNot Nothing Then RootOrder.AddOrderHistory(clone)
                    ProcessOrderReadyToBeExecuted(clone, DataPoolManager.EnumServicesSubTypes.Order_Que)
                    If parentQty <= 0 Then Exit Do
                Loop
            Else
                ProcessOrderReadyToBeExecuted(o, DataPoolManager.EnumServicesSubTypes.Order_Que)
            End If

        End Sub

        ''' <summary>
        ''' This is provided so that the adapter can call back the the order application. 
        ''' </summary>
        ''' <param name="e"></param>
        ''' <returns></returns>
        Public Function PlaceOrderFromAdapter(e As SerializationAdapter(Of Order)) As GenericResponse(Of Order)
            Return Me.PlaceOrder(New Order(e.Data))
        End Function

        Public Function PlaceOrder(o As Order) As GenericResponse(Of Order)
            Dim rsp As New GenericResponse(Of Order)
            If IgnoreOrderPlacementRequest Then
                rsp.AddError(New Exception("Order placement is an ignored state"))
                Return rsp
            End If

            ' Queue processing is held while the order is placed. ResumeOrderProcessing runs after
            ' the Try because the Catch takes every exception.
            SuspendOrderProcessing()
            Try
                If o.IsValid Then
                    o.TimeStamp()
                    ' A modified practice order first cancels its earlier copy, from the order
                    ' list (by order number) if it is pending there or otherwise from the queue (by
                    ' ItemGUID). It then resets its IDs so it is queued as a new order.
                    If o.IsModifedOrder AndAlso o.IsPracticeAccount Then
                        Dim earlier = GetOrderlist(o.accountID, o.orderId)
                        If o.orderStatus = OrderBase.EnumOrderStatus.Pending OrElse earlier IsNot Nothing Then
                            CancelOrder(earlier, DataPoolManager.EnumServicesSubTypes.OrderList)
                        Else
                            CancelOrder(GetOrderQueueItem(o.accountID, o.ItemGUID), DataPoolManager.EnumServicesSubTypes.Order_Que)
                        End If
                        o.ResetAllIDs()
                    End If

                    ' Live orders with no broker fall back to the primary provider. Practice
                    ' orders keep an empty broker ID.
                    If o.IsPracticeAccount = False AndAlso o.BrokerID = Nothing Then
                        o.BrokerID = Master.PrimaryProvider.ProviderID
                    End If

                    o.ProcessPreOrderTask()

                    Dim ol As New OrderListRequest(o.accountID, o.BrokerID)
                    Master.DataManager.AddToRequest(ol)

                    If o.orderStatus = OrderBase.EnumOrderStatus.Prepared Then
                        Dim pOrder = New PreparedOrder(o)
                        ' Blocks until the user answers. Cancelling gives an empty title, and the
                        ' order is still queued.
                        pOrder.Title = InputBox("Enter a title so that you can easily identify your order.", "Title", "My New Order")
                        AddToQue(pOrder)
                    Else
                        'here we must check any possibility of a syymbol selector
                        If o.HasSelectionSymbols AndAlso o.SymbolSelector.Filter = SymbolSelectorInput.EnumFinalSymbolSelectionFilterType.SelectorCurrentSymbol Then
                            Dim nSymbols = GetSymbolsFromSymbolSelector(o.SymbolSelector)
                            If nSymbols IsNot Nothing And nSymbols.Any Then
                                ' The selector is dropped before copying, so the per-symbol clones
                                ' carry no selector and are not expanded again. The original order
                                ' itself is not queued on this path.
                                o.DropSymbolsSelector()
                                For Each s In nSymbols
                                    Dim clone = o.Copy
                                    clone.Quote.symbol = s
                                    clone.SyncOrderSymbol()
                                    clone.SyncIDInfo()
                                    clone.Reset()
                                    AddToQue(clone)
                                Next
                            Else
                                rsp.AddError(New Exception("Issue : Attempted to generate multiple orders from symbol selector."))
                            End If
                        Else
                            AddToQue(o)
                        End If
                    End If

                    ' Data is set even when selector expansion added an error, and the activity
                    ' alert is still raised.
                    rsp.Data = o
                    If o.IsPracticeAccount Then
                        Master.Applications.Messaging.AlertActivity(ActivityEvent.EnumActivityEventType.ActivityEventPracticeOrder, o)
                    Else
                        Master.Applications.Messaging.AlertActivity(ActivityEvent.EnumActivityEventType.ActivityEventLiveOrder, o)
                    End If
                Else
                    If o.OrderOrigin = OrderBase.EnumOrderOrigin.Button Then
                        ' Only orders placed from a button show a message box, and it shows just
                        ' the first error.
                        MessagePlusBox.Show(o.Errors.First.Problem)
                    End If
                    rsp.AddError(o.Errors)
                End If
            Catch ex As Exception
                rsp.AddError(ex)
            End Try
            ResumeOrderProcessing()
            ' Runs for invalid orders too, but not when placement is ignored, since that returns
            ' early.
            Me.RequestIntradayUpdate(o.accountID)
            Return rsp
        End Function

        Public Overrides Sub [Start]()
            LoadAllData()
        End Sub

        ''' <summary>
        ''' This will process any send message ie everything but new orders a will do status checks on both brokers and internal
        ''' </summary>
        ''' <param name="o"></param>
        ''' <remarks></remarks>
        Friend Sub ProcessOrderResponseWithParentWaitingOnResponse(o As OrderList, RootOrder As Order)
            Try
                ' Equivalent to filled, rejected or cancelled. Partial fills and working states
                ' are ignored here, and any exception is swallowed.
                If Not (o.IsCompletelyFilled = False AndAlso o.IsRejected = False) OrElse o.IsCancelled Then
                    Dim OriginalOrder = RootOrder.GetHistoricalOrderByOrderID(o.orderId)
                    ProcessOrderResponse(o, OriginalOrder, RootOrder)
                    Master.Applications.Account.RequestAccountBalanceUpdate(o)
                End If
            Catch
            End Try

        End Sub

        Friend Sub ProcessOrderResponseWithOriginalOrder(Response As OrderList, OriginalOrder As OrderBase)
            ProcessOrderResponse(Response, OriginalOrder, Nothing)
            Master.Applications.Account.RequestAccountBalanceUpdate(Response)
        End Sub

        ''' <summary>
        ''' This will process any send message ie everything but new orders a will do status checks on both brokers and internal
        ''' </summary>
        ''' <param name="Response"></param>
        ''' <remarks></remarks>
        Friend Sub ProcessOrderResponse(Response As OrderList, OriginalOrder As OrderBase, ByVal RootOrder As Order)
            ' Robot attribution follows the root order when one is given, on both the response and
            ' the original order.
            If RootOrder Is Nothing Then
                Response.RobotGUID = OriginalOrder.RobotGUID
            Else
                Response.RobotGUID = RootOrder.RobotGUID
                OriginalOrder.RobotGUID = RootOrder.RobotGUID
            End If

            Try

                'NOTE: we are asuming that the attached order is the list owner
                'lets check if this list is now completly filled and then issue an order execution event
                If Response.IsCompletelyFilled Then
                    ' Fill alerts and execution activity fire only for full orders, not other
                    ' OrderBase types.
                    If TypeOf (OriginalOrder) Is Order Then
                        ProcessOrderAlerts(Response, DirectCast(OriginalOrder, Order))
                        If OriginalOrder.IsPracticeAccount Then
                            Master.Applications.Messaging.AlertActivity(ActivityEvent.EnumActivityEventType.ActivityEventPracticeExecution, Response)
                        Else
                            Master.Applications.Messaging.AlertActivity(ActivityEvent.EnumActivityEventType.ActivityEventLiveExecution, Response)
                        End If
                    End If
                End If
                If Response.IsCancelled OrElse Response.IsRejected Then
                    ' Behaviour values not listed below leave notification on.
                    Dim AllowClientNotification As Boolean = True
                    If Response.IsRejected Then
                        Select Case OriginalOrder.RejectedOrderBehavior
                            Case OrderBase.EnumRejectedOrderBehavior.Notify_Client
                                AllowClientNotification = True
                            Case OrderBase.EnumRejectedOrderBehavior.Silent
                                AllowClientNotification = False
                        End Select
                    Else
                        Select Case OriginalOrder.CancelledOrderBehavior
                            Case OrderBase.EnumCancelledOrderBehavior.Silent
                                AllowClientNotification = False
                            Case OrderBase.EnumCancelledOrderBehavior.Notify_Client
                                AllowClientNotification = True
                        End Select
                    End If

                    ' The cancel/reject activity alert is raised whatever the notification
                    ' behaviour.
                    If Response.IsPracticeAccount Then
                        Master.Applications.Messaging.AlertActivity(ActivityEvent.EnumActivityEventType.ActivityEventPracticeCancelRejected, Response)
                    Else
                        Master.Applications.Messaging.AlertActivity(ActivityEvent.EnumActivityEventType.ActivityEventLiveCancelRejected, Response)
                    End If

                    ' When the client is notified, the order leaves the pending buffer and the
                    ' method returns here, so root-order bookkeeping and the success callback are
                    ' skipped. A silent reject or cancel falls through to both.
                    If AllowClientNotification = True Then
                        RemoveOrderbaseFromPendingBuffer(Response)
                        If OriginalOrder.IsRobotOrder Then Master.Applications.Robot.ProcessOrderResponse(Response, OriginalOrder, False)
                        If Response.IsRejected Then
                            ExecuteApplicationEventTracking(Response, LinxClientCallBackEvent.EnumEventType.LinxClientCallBackEventRejected)
                        Else
                            ExecuteApplicationEventTracking(Response, LinxClientCallBackEvent.EnumEventType.LinxClientCallBackEventCancel)
                        End If
                        Exit Sub
                    End If
                End If

                If OriginalOrder.RootOrderGUID <> Nothing OrElse RootOrder IsNot Nothing Then
                    'if we have a root order guid then we are a sub order
                    Dim rOrder As Order
                    If RootOrder Is Nothing Then
                        If OriginalOrder.RootOrderGUID = Nothing Then 'our orginal order is is our root order
                            rOrder = Master.DataManager.PoolOfOrderQue(Response.accountID).Items.FirstOrDefault(Function(eo) DirectCast(eo, Order).orderId = OriginalOrder.orderId) 'if it is our order que then wil will use it for updating
                        Else
                            rOrder = Master.DataManager.PoolOfOrderQue(Response.accountID).Items.FirstOrDefault(Function(eo) DirectCast(eo, Order).ItemGUID = OriginalOrder.RootOrderGUID) 'if it is our order que then wil will use it for updating
                        End If
                    Else
                        rOrder = RootOrder
                    End If

                    If rOrder IsNot Nothing Then
                        'if we are now completly filled or are cancelled then we just remove the total filled from the outstanding
                        If Response.IsCancelled Then
                            ' Entering trades count positive and exiting trades negative. A cancel
                            ' backs out the whole ordered quantity, and a fill adds the filled
                            ' quantity. For example, a cancelled entering order of 100 lowers the
                            ' outstanding total by 100, and a 40-lot exiting fill lowers it by 40.
                            rOrder.TotalFilledOutstanding -= (Response.orderedQuantity * If(Response.IsEnteringTrade, 1, -1))
                        Else
                            rOrder.TotalFilledOutstanding += (Response.filledQuantity * If(Response.IsEnteringTrade, 1, -1))
                        End If

                        rOrder.IsDirty = True

                        'attach this orderlist and updat the order to reflect this info
                        rOrder.AttachOrderResponseInfo(Response, OriginalOrder)
                        ' Root status is re-evaluated only when nothing is left unfilled or this
                        ' response is a full fill or cancel. Otherwise the root is marked as
                        ' partially filled.
                        If rOrder.HasUnFilledOrders = False Or Response.IsCompletelyFilled Or Response.IsCancelled Then
                            CheckRootOrderStatus(rOrder, Response)
                        Else
                            rOrder.LastAssociatedOrderStatus = OrderBase.EnumOrderStatus.PartialFill
                        End If

                        Select Case OriginalOrder.PendingOrderBehavior
                            Case OrderBase.EnumPendingOrderBehavior.Standard
                            ' Overrides the status chosen above whenever the root still holds
                            ' orders.
                            Case OrderBase.EnumPendingOrderBehavior.Do_Not_Put_Root_Order_To_Pending
                                If rOrder.HasOrders Then rOrder.LastAssociatedOrderStatus = OrderBase.EnumOrderStatus.Unkown
                        End Select

                        ' Logging covers live accounts only and records each response as an
                        ' error-style record.
                        If rOrder.IsPracticeAccount = False AndAlso Master.Applications.Monitor.LoggingEnabled Then
                            Dim msg = New LogEvent("ProcessOrderResponse", Response.Save().ToString(), "Order", Master.DataSourceContext.Route.ToString, BaseMonitoring.EnumRecordStyle.ERRORRECORD, "ERR99099")
                            Master.Applications.Monitor.LogEvent(msg)
                            msg = New LogEvent("ProcessOrderResponse", rOrder.LastAssociatedOrderStatus.ToString, "Status", Master.DataSourceContext.Route.ToString, BaseMonitoring.EnumRecordStyle.ERRORRECORD, "ERR99099")
                            Master.Applications.Monitor.LogEvent(msg)
                        End If

                    End If
                End If

                ' Sent for fills, partial fills and silent rejects or cancels alike. If anything
                ' above throws, no callback is sent and the error goes to the event log.
                ExecuteApplicationEventTracking(Response, LinxClientCallBackEvent.EnumEventType.LinxClientCallBackEventSuccess)
            Catch ex As Exception
                Master.Applications.Monitor.LogEvent(New LogEvent("ProcessOrderResponse", ex.Message, "Order", Master.DataSourceContext.Route.ToString, BaseMonitoring.EnumRecordStyle.ERRORRECORD))
            End Try

        End Sub

        Friend Function GetOrderByClientOrderID(Entering As Boolean, ClientOrderID As String, AcctID As String) As OrderList
            ' Matches on both trade direction and client ID and returns Nothing when no list
            ' matches.
            Dim ol = CType(Master.DataManager.PoolOfOrderList(AcctID).Items.FirstOrDefault(Function(eo) DirectCast(eo, OrderList).IsEnteringTrade = Entering AndAlso DirectCast(eo, OrderList).ClientID = ClientOrderID), OrderList)
            Return ol
        End Function

        ''' <summary>
        ''' Prcesses all practice orders that have made it through the que so far
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub ProcessAllNonFolderPracticeOrdersInQue()
            Dim l As List(Of BaseAbstract)
            ' ToList snapshots the pools so processing can alter them during the loop.
            For Each kvp In Master.DataManager(DataPoolManager.EnumServicesSubTypes.Order_Que).ToList
                l = (From om As BaseAbstract In kvp.Value.Items Where om IsNot Nothing AndAlso CType(om, AccountBase).IsPracticeAccount = True).ToList
                l.ForEach(AddressOf ProcessNonFolderPracticeOrdersInQue)
            Next
        End Sub


        Friend Sub ProcessAllNonFolderPracticeOrdersInQue(AccountID As String)
            If AccountBase.IsPracticeAccount(AccountID) Then
                Dim p = Master.DataManager.PoolOfOrderQue(AccountID)
                ' LoopingEnd sits after the Try, so it runs even when processing throws.
                p.Items.LoopingStart()
                Try
                    Dim l = p.Items.Where(Function(o As Order) o IsNot Nothing AndAlso o.IsPracticeAccount).ToList

                    l.ForEach(AddressOf ProcessNonFolderPracticeOrdersInQue)
                Catch ex As Exception

                End Try

                p.Items.LoopingEnd()
            End If


        End Sub

        ''' <summary>
        ''' Does a complete processing of the 3 pools of data for each account
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub ProcessAllPracticeData()
            '2. Go continue or modify the order que
            For Each kvp In Master.DataManager(DataPoolManager.EnumServicesSubTypes.Order_Que).ToList
                ProcessAllPracticeData(kvp.Key)
            Next
        End Sub

        ''' <summary>
        ''' Does a complete processing of the 3 pools of data
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub ProcessAllPracticeData(AccountID As String)
            '1. Do a total clean pool
            Master.DataManager.PoolOfOrderQue(AccountID).RemoveAllByMarkedForRemoval()
            '1.Go process all of the activity in the order list.
            ProcessPracticeOrdersPendinginOrderList(AccountID)
            '2. Go continue or modify the order que
            ProcessAllNonFolderPracticeOrdersInQue(AccountID)
            '4,5,6 - no working orders are processed here because they are all added to the order list
            '7.  This will respect the order que
            CloseAllPositionsAllOrder(DataPoolManager.EnumServicesSubTypes.Order_Que, Master.DataManager.PoolOfOrderQue(AccountID).Items)
        End Sub

        ''' <summary>
        ''' Will place a close order on any position
        ''' </summary>
        ''' <param name="accountID"></param>
        ''' <returns></returns>
        Public Function CloseAllOpenPositions(accountID As String) As BasicResponse
            Dim rsp As New BasicResponse
            Try
                ' Null positions are skipped. An exception stops the remaining closes and is
                ' returned as an error.
                Dim l = (From pp As BaseAbstract In Master.DataManager.PoolOfAccountPositions(accountID).Items Where pp IsNot Nothing).ToList
                l.ForEach(AddressOf SetPositionToZero)
            Catch ex As Exception
                rsp.AddError(ex)
            End Try
            Return rsp
        End Function

        Friend Sub CloseAllPositionsAllOrder(s As DataPoolManager.EnumServicesSubTypes, l As ObservableCollection(Of BaseAbstract))
            'in this case we will get wht we are after but not calling processing process to avoid a change collection event
            l.ToList.ForEach(Sub(oPoo)
                                 If oPoo IsNot Nothing AndAlso CType(oPoo, Order).IsPracticeAccount = True AndAlso CType(oPoo, Order).PositionInHouse <> 0 Then
                                     Me.CloseAllPositions(CType(oPoo, Order), s)
                                 End If
                             End Sub)
        End Sub

        ''' <summary>
        ''' This will raise the order from its filled state and put it back in the que marked in failed mode. This can trigger the need to refetch a new order here
        ''' </summary>
        ''' <param name="o"></param>
        ''' <remarks></remarks>
        Friend Sub ResumbitFailedOrder(o As Order)
            If o Is Nothing Then Exit Sub 'not collection nothing has infested our tracker unknown
            Dim rtime = Master.Applications.Config.Order.Order_Failed_Retries
            ' Retries while the attempt count is below the configured limit. With a limit of 3,
            ' attempts 0, 1 and 2 are reissued, and the next failure marks the order Rejected. The
            ' order is queued again in both cases.
            If o.FailedAttempts < rtime Then
                o.FailedAttempts += 1
                ' A fresh client ID lets the broker accept the retry as a new request.
                o.ReIssueClientID()
            Else
                o.orderStatus = OrderBase.EnumOrderStatus.Rejected
                o.Message = "Order was rejected multiple times by broker"
            End If
            AddToQue(o)
        End Sub

        Public Function GetOrderListOpenOrders(accountID As String) As List(Of OrderList)
            Return GetOrderListItemByStatus(accountID, OrderBase.EnumOrderStatus.Pending)
        End Function

        Public Function GetOrderListItemByStatus(acctID As String, t As OrderBase.EnumOrderStatus) As List(Of OrderList)
            Return (From ol As OrderList In Master.DataManager.PoolOfOrderList(acctID).Items Where ol IsNot Nothing AndAlso ol.orderStatus = t).ToList
        End Function

        Public Function GetOrderlist(acctID As String, orderNum As String) As OrderList
            Return CType(Master.DataManager.PoolOfOrderList(acctID).Items.FirstOrDefault(Function(o) DirectCast(o, OrderList).orderId = orderNum), OrderList)
        End Function

        Public Function GetOrderListUsingFunction(accountID As String, f As Func(Of OrderList, Boolean)) As List(Of OrderList)
            Return (From ol As OrderList In Master.DataManager.PoolOfOrderList(accountID).Items Where ol IsNot Nothing AndAlso f(ol) = True).ToList
        End Function

        Public Function CountOrderList(accountID As String, f As Func(Of OrderList, Boolean)) As Integer
            Return (From ol As OrderList In Master.DataManager.PoolOfOrderList(accountID).Items Where ol IsNot Nothing AndAlso f(ol) = True).Count
        End Function

        Public Function GetOrderQueueItem(acctID As String, eItemGUID As String) As Order
            Return CType(Master.DataManager.PoolOfOrderQue(acctID).Items.FirstOrDefault(Function(o) DirectCast(o, Order).Guid = eItemGUID), Order)
        End Function

        Public Function GetOrderQueue(acctID As String) As List(Of Order)
            Dim cfc = (From eo As Order In Master.DataManager.PoolOfOrderQue(acctID).Items).ToList
            Return cfc
        End Function

        Public Function GetOrderQueueUsingFunction(acctID As String, f As Func(Of Order, Boolean)) As List(Of Order)
            Return (From eo As Order In Master.DataManager.PoolOfOrderQue(acctID).Items Where f(eo) = True).ToList
        End Function


        Private Sub ProcessOrderAlerts(o As OrderList, ro As Order)
            ' Orders without an alert produce nothing.
            If ro.HasAlert = False Then Exit Sub
            Dim ai As New AlertItem
            Dim s = "garleDor Order Alert!" & vbNewLine & vbNewLine
            s &= String.Format("{0} - {1}", ro.orderAction, If(ro.Quote.IsOption = True, ro.Quote.GetOptionDisplayName, ro.Quote.symbol)) & vbNewLine
            s &= String.Format("{0} @ {1}", o.filledQuantity, o.executedPrice) & vbNewLine
            s &= String.Format("Placed : {0} ", o.orderPlacedTime) & vbNewLine
            s &= String.Format("Executed : {0} ", o.orderExecutedTime) & vbNewLine
            ' Only the first format argument is used. The extra arguments are ignored.
            s &= String.Format("Origin : {0}", ro.OrderOrigin, ro.Quote.symbol) & vbNewLine
            ' The robot line is added only when the robot can still be found by the root order's
            ' robot GUID.
            If o.IsRobotOrder Then
                Dim robot = Master.Applications.Robot.FindRobot(ro.RobotGUID)
                If robot IsNot Nothing Then
                    s &= String.Format("Robot : {0}", robot.Title) & vbNewLine
                End If
            End If
            s &= vbNewLine & vbNewLine
            s &= String.Format("http://www.garledor.com", ro.OrderOrigin, ro.Quote.symbol) & vbNewLine

            With ai
                .EmailMessage = s
                .Target = ro.AlertTarget
                .Sound = ro.AlertSound
                ' Each fill raises its own one-time alert.
                .IsOneTimeAlert = True
            End With
            Master.Applications.Alerts.Alert(ai)
        End Sub

        ''' <summary>
        '''  This will be the only way that orders are removed no matter the state of the order that was the original cause there will be no knock on effects from this just a flag set to remove it regardless
        ''' </summary>
        ''' <param name="OrderGUID"></param>
        ''' <remarks></remarks>
        Public Sub RemoveOrderPassivelyByGUID(OrderGUID As String, AccountID As String)
            ' Only marks the item. It is dropped by RemoveAllByMarkedForRemoval, which
            ' ProcessAllPracticeData runs first for each account.
            Master.DataManager.PoolOfOrderQue(AccountID).MarkByItemGUID(OrderGUID)
        End Sub

        Private Function GetFilledOrderListsGrouped(l As List(Of OrderList)) As Dictionary(Of String, OrderList)
            Dim combo As New Dictionary(Of String, OrderList)
            Dim DoubleOrder As OrderList = Nothing
            ' Keeps the first order list for each account-and-symbol key. For example, three lists
            ' where two share a key give a dictionary of two entries, holding the earlier list of
            ' the pair. A Nothing key makes Add throw.
            l.GroupBy(Function(o) o.UniqueAccountAndSymbolID).ToList.ForEach(Sub(item)
                                                                                 DoubleOrder = item.FirstOrDefault
                                                                                 combo.Add(item.Key, DoubleOrder)
                                                                             End Sub)
            Return combo
        End Function


    End Class

End Namespace
