' Runs one polling loop per provider service map on BackgroundWorker threads. Each loop pulls
' pending work out of the shared pools in Master.DataManager, sends it to the provider, and hands
' accepted results back to the data manager for routing. Start initializes every active provider
' and strips from each non-primary provider's maps the services the primary provider also offers.
' It then launches a worker for every map that still has services. Each worker calls RequestData
' for its services round after round, and the status returned decides whether the map sleeps and
' restarts. Workers stop when CancelProcesses or Dispose requests cancellation; the only engine
' state they share is the Workers list and the simulator quote cache.
Imports System.ComponentModel
Imports System.Threading
Imports garleDor.Abstracts
Imports garleDor.Data.DataContainers
Imports garleDor.Data
Imports garleDor.Core
Imports garleDor.Provider
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports garleDor.Addin
Imports garleDor.Interfaces

Namespace DataProvider

    ''' <summary>
    ''' One instance serves every active provider of the MasterApplication it was built with.
    ''' Results leave this class through Master.DataManager.ProcessDataFromProvider and the monitor
    ''' log, not through return values to callers.
    ''' </summary>
    Public NotInheritable Class DataProviderProcessorEngine
        Implements IDisposable

        ''' <summary>
        ''' Only stores the application; no provider is touched and no worker starts until Start is
        ''' called.
        ''' </summary>
        Public Sub New(ByVal e As MasterApplication)
            Master = e
        End Sub

        ''' <summary>
        ''' Raised by Content_Progress with a worker's UserState; the parameter has no declared
        ''' type, so subscribers receive an Object.
        ''' </summary>
        Public Event OnUpdateData(ByVal p1)

        ''' <summary>
        ''' Every worker created by Start is appended here and never removed, so CancelProcesses and
        ''' Dispose also reach workers that have already finished. A second call to Start adds a
        ''' second set of workers next to the first.
        ''' </summary>
        Friend Workers As New List(Of System.ComponentModel.BackgroundWorker)
        ''' <summary>
        ''' Read-only auto property assigned once in the constructor; every provider, pool,
        ''' configuration and logging access in this class goes through it.
        ''' </summary>
        Protected ReadOnly Property Master As MasterApplication

        ''' <summary>
        ''' Quotes already sent to a streaming provider by the SimulatorOnly service. It is one
        ''' field for the whole engine, so every worker running that service reads and replaces the
        ''' same list; a round replaces it wholesale rather than merging.
        ''' </summary>
        Private _CachedQuoteList As New List(Of Quote)

        ''' <summary>
        ''' Reads Master.ActiveProviders and Master.PrimaryProvider, so both must be set before this
        ''' is called. Initialize runs on every provider before any services mapping is read, so
        ''' mappings are taken from initialized providers.
        ''' </summary>
        Public Sub [Start]()

            Dim _DowSPNasdaqQuoteRequestSupported = Master.PrimaryProvider.GetSupportedServicesMapping

            'Make sure all brokers are initialized
            Master.ActiveProviders.ForEach(Sub(e) e.Initialize())

            ' Providers are visited in ActiveProviders order, and the workers of an earlier
            ' provider are started before those of a later one.
            For Each mBroker As ProviderBase In Master.ActiveProviders
                For Each service As ProviderServicesMap In mBroker.GetSupportedServicesMapping

                    'We want to make sure that the data from the first Provider gets placed first in the DataPool
                    'Then the second provider

                    If mBroker IsNot Master.PrimaryProvider Then
                        ' Trims this non-primary provider's map before the Any check below, so a
                        ' map whose services the primary provider also offers ends up with no
                        ' worker at all. Example: the primary offers quotes; a second provider
                        ' offers quotes and charts; its map keeps only charts, unless its quote
                        ' service is already running.
                        RetriveProviderDowSPNasdaqData(Master.PrimaryProvider, mBroker, service)
                    End If

                    ' A map left empty by the trimming above, or empty from the start, gets no
                    ' worker and is never polled.
                    If service.Services.Any Then

                        Workers.Add(New System.ComponentModel.BackgroundWorker)
                        With Workers.Last

                            AddHandler .DoWork, AddressOf Content_DoWork
                            AddHandler .RunWorkerCompleted, AddressOf Content_Completed
                            ' BackgroundWorker.CancelAsync throws InvalidOperationException unless
                            ' this flag is set, and both CancelProcesses and Dispose depend on it.
                            .WorkerSupportsCancellation = True

                            ' The provider and its map travel as a two-element Object array.
                            ' Content_DoWork reads them back by index 0 and 1, so the order here
                            ' must match.
                            .RunWorkerAsync({mBroker, service})
                            'http://stackoverflow.com/questions/4867070/all-backgroundworkers-not-doing-their-tasks-when-running-in-parallel
                            'We cant use Parrallel .Foreach
                        End With
                    End If
                Next

            Next

        End Sub

        ''' <summary>
        ''' Only requests cancellation and returns at once without waiting. A worker that is in the
        ''' middle of a provider call or a sleep finishes that step before it sees the flag.
        ''' </summary>
        Public Sub CancelProcesses()
            Workers.ForEach(Sub(e) e.CancelAsync())
        End Sub

        ''' <summary>
        ''' Body of each worker thread, one per provider map. Several of these run at the same time
        ''' and read and write the same DataManager pools through RequestData.
        ''' </summary>
        Private Sub Content_DoWork(sender As Object, e As DoWorkEventArgs)

            Dim worker As BackgroundWorker = CType(sender, BackgroundWorker)
            Dim mBroker As ProviderBase = e.Argument(0)
            Dim mService As ProviderServicesMap = e.Argument(1)

            ' Built once before the loop. A detail that RequestData disables later, as the account
            ' list and NASDAQ_SPX cases do, stays in this list, and CanExecute decides whether it
            ' runs again.
            Dim ServicesToUse = (From service In mService.Services Where service IsNot Nothing AndAlso Not service.Disabled).ToList

            ' With nothing enabled the worker ends here, and Content_Completed logs it as a normal
            ' completion.
            If ServicesToUse.Count = 0 Then Exit Sub

            'Make sure broker is started
            mService.StartIfNotRunning()
            ' The map is started first, then its services. Both happen once per worker, before the
            ' first polling round.
            mService.StartServicesIfNotRunning()

            'Do until we cancel this service
            Do Until worker.CancellationPending

                For Each service In ServicesToUse
                    If service.CanExecute Then

                        ' RequestData returns Already_Executed when no request was sent. When
                        ' RequiresSleep reports true for the returned status, the map sleeps for
                        ' this service, then the single service restarts, then the whole map
                        ' restarts, in that order.
                        If service.RequiresSleep(RequestData(mBroker, service, worker)) Then
                            'Next round, do a sleep
                            mService.SleepIfRequired(service)

                            'Restart Single Service
                            service.Restart()

                            'Restart All services
                            mService.Restart()
                        End If
                    End If

                    ' Cancellation is checked after every service, so stopping does not wait for
                    ' the rest of the round.
                    If worker.CancellationPending Then Exit For
                Next
                ' Each round ends with the map's own rate limit, after a success too and when no
                ' service was due.
                If Not worker.CancellationPending Then mService.SleepIfRequired(Nothing)
            Loop

            ' Runs once after cancellation ends the loop, still on the worker thread. It is not
            ' reached when the worker exits early because no service was enabled.
            mBroker.CancelPendingRequest()

        End Sub

        ''' <summary>
        ''' Returns chunk number _ChunkID of size _RequestTotalNumber. The function has no declared
        ''' return type, so the result is an Object that callers convert back to a list implicitly.
        ''' </summary>
        Private Function GetChunkFromList(Of T)(_List As List(Of T), _ChunkID As Integer, _RequestTotalNumber As Integer)

            Dim _Total = _List.Count
            If _Total > 0 Then
                ' Example: 7 items with size 3 and chunk 2 skips 6 and takes Min(7 - 6, 3) = 1,
                ' giving only the seventh item. A chunk index past the end gives an empty list,
                ' because Take with a count of zero or less returns nothing.
                Dim _ReturnList = _List.Skip(_ChunkID * _RequestTotalNumber).Take(Math.Min(_Total - _ChunkID * _RequestTotalNumber, _RequestTotalNumber))
                Return _ReturnList.ToList
            End If

            ' An empty input gives Nothing rather than an empty list; every caller checks Count >
            ' 0 before calling.
            Return Nothing
        End Function

        ''' <summary>
        ''' Handles one service detail per call. At most one order, one cancel, one chart request or
        ''' one chunk of accounts or quotes is picked from the pools and sent to the provider, and
        ''' the pool is updated for the outcome. Accepted data is then routed through the DataRouter
        ''' built here. The returned status is what Content_DoWork passes to RequiresSleep.
        ''' </summary>
        Private Function RequestData(ByVal mBroker As ProviderBase,
                                     ByVal mDetail As ProviderServicesMapDetail,
                                     ByVal worker As BackgroundWorker) As ProviderDataResponseStatus.EnumResponseStatus

            ' The meaning depends on the case. In the two order cases it means the order ran out
            ' of retries or hit a failure that is not retried, and so is rejected. In the chart
            ' case it means the request is finished, either succeeded or over its limit.
            Dim _SaveOrderHistory As Boolean
            ' Gate for the shared quote block: the merged QuoteList is sent only when this is
            ' True.
            Dim IsLastStreamingEquityQuotes As Boolean

            ' AccountBalance is only a starting value. Each case that sends a request first sets
            ' its own ServicePath, which is what ProcessDataFromProvider receives.
            Dim _DataRouter = New DataRouter(DataPoolManager.EnumServicesSubTypes.AccountBalance)
            ' Stays Nothing when a case finds nothing to send. Then the routing step does nothing
            ' and the method returns Already_Executed.
            Dim _Response As IProviderDataResponse = Nothing
            Try

                Select Case mDetail.Service


                    ' The routing step at the end skips custom services, so this response is not
                    ' passed to ProcessDataFromProvider by this method. Only its status is
                    ' returned.
                    Case ProviderBase.EnumProviderServices.Request_Any_Custom_Service
                        _Response = mBroker.RequestCustomService(mDetail.CustomServiceKey)
                        _DataRouter.ServicePath = DataPoolManager.EnumServicesSubTypes.Custom_Request_Route
                    Case ProviderBase.EnumProviderServices.Token_Refresh
                        _Response = mBroker.RequestTokenRefresh
                        _DataRouter.ServicePath = DataPoolManager.EnumServicesSubTypes.Token_Refresh

                    ' An order qualifies when it is not null, belongs to this provider, is not
                    ' marked for removal, is an executable live singular order without real
                    ' conditions, and has a ProcessAfter that is unset or already past. One
                    ' qualifying order is placed per call.
                    Case ProviderBase.EnumProviderServices.Order_Que
                        ''======================================================================
                        ''This covers orders
                        Dim GetActiveOrderQue = From accountPool In Master.DataManager(DataPoolManager.EnumServicesSubTypes.Order_Que)
                                                Where accountPool.Value.Items.Any(Function(o As Order) o IsNot Nothing AndAlso o.BrokerID = mBroker.ProviderID AndAlso Not o.MarkedForRemoval AndAlso o.IsExecutableLiveSingularOrder AndAlso Not o.HasAnyRealConditions AndAlso (Not o.ProcessAfter.HasValue OrElse o.ProcessAfter.Value <= Now))

                        ' Account pools that hold a qualifying order are ranked by the smallest
                        ' PlacementAttempt among all their items, qualifying or not. Example: pool
                        ' A holds an ineligible order with 0 attempts and a qualifying one with 3,
                        ' and pool B's lowest is 2; pool A still wins.
                        Dim GetPoolByAccount = GetActiveOrderQue.OrderBy(Function(v) v.Value.Items.Cast(Of Order).Min(Function(queuedOrder As Order) queuedOrder.PlacementAttempt)).FirstOrDefault

                        Dim DataAfterWhere As Order = Nothing

                        ' The Value check covers the case where no account pool qualified.
                        If Not GetPoolByAccount.Value Is Nothing Then

                            ' Inside the chosen pool the same filter is applied again, and the
                            ' order with the fewest placement attempts is taken. Fresh orders
                            ' therefore go before orders that have already failed.
                            DataAfterWhere = GetPoolByAccount.Value.Items.Where(Function(queuedOrder As Order) queuedOrder IsNot Nothing AndAlso queuedOrder.BrokerID = mBroker.ProviderID AndAlso Not queuedOrder.MarkedForRemoval AndAlso queuedOrder.IsExecutableLiveSingularOrder AndAlso Not queuedOrder.HasAnyRealConditions AndAlso (Not queuedOrder.ProcessAfter.HasValue OrElse queuedOrder.ProcessAfter.Value <= Now)).OrderBy(Function(queuedOrder As Order) queuedOrder.PlacementAttempt).FirstOrDefault

                        End If

                        If DataAfterWhere IsNot Nothing Then

                            _DataRouter.ServicePath = DataPoolManager.EnumServicesSubTypes.Order_Que
                            ' This copy is what the routing step passes on as the original
                            ' request. The queued DataAfterWhere is the object whose removal mark,
                            ' attempts, ProcessAfter, status and message change below.
                            _DataRouter.OriginalRequestObject = DataAfterWhere.Copy
                            'push it to the broker

                            'Fix and Correct Prices
                            Dim Temp As Order = New Order
                            If TypeOf DataAfterWhere Is Order Then
                                Temp = DataAfterWhere.Copy
                            Else
                                Temp.CopyFrom(DataAfterWhere)
                            End If

                            Dim _Quote As Quote = Master.Applications.Data.GetQuoteOrAdd(Temp.symbol)
                            ' Only the copy Temp has its prices corrected to the symbol's MinTick
                            ' before sending; the queued order keeps its own prices.
                            Temp.CorrectPrices(_Quote.MinTick)

                            ' Any exception in the ID and root-order bookkeeping below is
                            ' swallowed, so the placement request after this block is still sent.
                            Try
                                ' A modified order keeps its existing orderID; any other order
                                ' takes the provider's next ID.
                                If Not Temp.IsModifedOrder Then
                                    Dim nOrderID As String = mBroker.GetNextOrderID

                                    ' For a String, <> Nothing is also False for an empty string,
                                    ' so an empty ID from the provider leaves Temp.orderID
                                    ' unchanged.
                                    If nOrderID <> Nothing Then
                                        Temp.orderID = nOrderID
                                    End If

                                End If

                                'Update Parent with the Child's Update
                                Dim MainOrder = Master.Applications.Order.GetRootOrder(_DataRouter.OriginalRequestObject)
                                ' When the queued order has a root order, the new ID is recorded
                                ' on that root against the copy held as OriginalRequestObject.
                                If MainOrder IsNot Nothing Then
                                    If Temp.orderID <> Nothing Then
                                        MainOrder.AddAssociatedOrderNumber(Temp.orderID, _DataRouter.OriginalRequestObject)
                                    End If

                                    ' The root's LastAssociatedOrderStatus becomes Submitted or
                                    ' Pending_Entry depending on its pending-order behavior. Any
                                    ' other behavior leaves it unchanged.
                                    Select Case MainOrder.PendingOrderBehavior
                                        Case Order.EnumPendingOrderBehavior.Place_once_Child_Trades_Are_All_Closed
                                            MainOrder.LastAssociatedOrderStatus = Order.EnumOrderStatus.Submitted
                                        Case Order.EnumPendingOrderBehavior.Place_once_Main_Order_is_Filled
                                            MainOrder.LastAssociatedOrderStatus = Order.EnumOrderStatus.Pending_Entry
                                    End Select

                                    ' Runs for every order that has a root, whichever behavior was
                                    ' matched above.
                                    OrderApplication.ReAlignRootChildBehaviors(MainOrder, Temp)
                                End If
                            Catch Ex As Exception
                                'Continue, as its very low risk here ?
                            End Try

                            'Send the order request
                            _Response = mBroker.RequestOrderPlacement(Temp)

                            ' The order details are appended once here, so every log entry below
                            ' for this attempt carries them.
                            _Response.ResponseStatus.Description &= String.Format(" : Order Info {0} {1} {2} {3}", DataAfterWhere.symbol, DataAfterWhere.orderAction.ToString, DataAfterWhere.orderedQuantity, DataAfterWhere.Quote)

                            'Note: The order data gets updated higher in the chain by processdata from provider by primary broker
                            Select Case _Response.ResponseStatus.Status
                                ' These four statuses count as accepted; the two order-state ones
                                ' mean the provider found the order already canceled or filled.
                                ' The same set is routed to ProcessDataFromProvider at the end of
                                ' the method.
                                Case ProviderDataResponseStatus.EnumResponseStatus.Success,
                                     ProviderDataResponseStatus.EnumResponseStatus.Success_Although_No_DataReturned,
                                     ProviderDataResponseStatus.EnumResponseStatus.Order_State_When_Requested_Canceled,
                                     ProviderDataResponseStatus.EnumResponseStatus.Order_State_When_Requested_Filled

                                    'Remove this order from the queue
                                    DataAfterWhere.MarkForRemoval()

                                    'Save order Initialization History
                                    Try

                                        ' Starts as an empty list, so ReconnectOrderHistory still
                                        ' gets a list when the response carries no OrderList,
                                        ' either directly or wrapped in a DataRouter.
                                        Dim _List As OrderList = New OrderList

                                        If _Response.Data IsNot Nothing Then

                                            If TypeOf _Response.Data Is DataRouter Then

                                                If CType(_Response.Data, DataRouter).Data IsNot Nothing AndAlso TypeOf CType(_Response.Data, DataRouter).Data Is OrderList Then

                                                    _List = CType(CType(_Response.Data, DataRouter).Data, OrderList)

                                                End If

                                            Else

                                                If TypeOf _Response.Data Is OrderList Then
                                                    _List = _Response.Data
                                                End If

                                            End If

                                        End If

                                        If _List IsNot Nothing Then

                                            ' Links the sent copy to whatever list the provider
                                            ' returned, possibly the empty one created above.
                                            Master.Applications.Order.ReconnectOrderHistory(Temp, _List)

                                            Try
                                                ' Writes the provider's ID onto the copy that the
                                                ' routing step hands to ProcessDataFromProvider. If
                                                ' the cast fails, the copy keeps its ID.
                                                CType(_DataRouter.OriginalRequestObject, OrderBase).orderID = _List.orderID
                                            Catch EX As Exception

                                            End Try

                                            ' The popup records the provider title and the ID from
                                            ' the returned list; any exception in this block is
                                            ' swallowed by the surrounding Catch.
                                            Master.Applications.Monitor.LogEvent(New LogEvent($"{mBroker.AddinInfo.Title} : Order Placed", _Response.ResponseStatus.Description, "Order Placed", Master.DataSourceContext.Route.ToString, BaseMonitoring.EnumRecordStyle.PopUp, $"Placed {_List.orderID}"))


                                        End If

                                    Catch Ex As Exception
                                        'Intentionally Placed
                                    End Try

                                ' Any other status is a failed placement. The configured action is
                                ' looked up for that status; the False argument marks this as a
                                ' placement, as opposed to the cancel case below, which passes
                                ' True.
                                Case Else
                                    'The trade has failed

                                    Dim _SelectedFailureAction As garleDor.Settings.OrderSetting.OrderFailedAction = Master.Applications.Config.Order.GetFailedOrderAction(_Response.ResponseStatus.Status, False)
                                    ' Each failure counts, and selection favours the fewest
                                    ' attempts, so a failing order falls behind fresher ones in
                                    ' its pool.
                                    DataAfterWhere.PlacementAttempt += 1

                                    _Response.ResponseStatus.Description &= String.Format(" Failed Attempts {0}  ", DataAfterWhere.PlacementAttempt)

                                    Select Case _SelectedFailureAction

                                        Case Settings.OrderSetting.OrderFailedAction.Try_Again_Once, Settings.OrderSetting.OrderFailedAction.Try_Again_Up_To_X_Times

                                            ' Example: with Order_Failed_Retries at 2, attempts 1
                                            ' and 2 are retried. Attempt 3 gives 3 > 2, and the
                                            ' order is rejected.
                                            _SaveOrderHistory = DataAfterWhere.PlacementAttempt > Master.Applications.Config.Order.Order_Failed_Retries

                                            If Not _SaveOrderHistory Then
                                                'We should be OK to do this
                                                Dim _delay = Master.Applications.Config.Order.GetFailedOrderActionDelay(_Response.ResponseStatus.Status, False)
                                                ' The delay pushes ProcessAfter into the future, so
                                                ' the qualifying filter skips this order until then.
                                                ' No delay is set once retries are used up.
                                                DataAfterWhere.ProcessAfter = Now.AddSeconds(_delay)
                                            End If

                                            With DataAfterWhere
                                                .Message = String.Format("[{0}] : {1}", _Response.ResponseStatus.Status.ToString, _Response.ResponseStatus.Description)
                                            End With
                                        Case Else

                                            ' Every other configured action rejects the order
                                            ' after its first failure.
                                            _SaveOrderHistory = True

                                    End Select

                                    ' Logged on every failure, before the rejection step, so a
                                    ' rejected order produces both a failure entry and a removal
                                    ' entry.
                                    Master.Applications.Monitor.LogEvent(New LogEvent($"{mBroker.AddinInfo.Title} : Order Failed", _Response.ResponseStatus.Description, "Order Failure", Master.DataSourceContext.Route.ToString, BaseMonitoring.EnumRecordStyle.PopUp, $"Failed {DataAfterWhere.orderID}"))

                            End Select

                            ' Rejection sets the status and message on the queued order and logs a
                            ' removal, but this case does not mark it for removal. Whether it is
                            ' picked again rests on the qualifying filter above.
                            If _SaveOrderHistory Then

                                With DataAfterWhere
                                    .orderStatus = Order.EnumOrderStatus.Rejected_By_Broker
                                    .Message = $"The order was rejected by broker. [{_Response.ResponseStatus.Status.ToString}] : {_Response.ResponseStatus.Description}"
                                End With

                                Master.Applications.Monitor.LogEvent(New LogEvent($"{mBroker.AddinInfo.Title} : Order Removed", _Response.ResponseStatus.Description, "Order Removed", Master.DataSourceContext.Route.ToString, BaseMonitoring.EnumRecordStyle.PopUp, DataAfterWhere.orderID))

                            End If


                        End If

                    ' Follows the placement case for OrderList items in the cancel pools. The
                    ' filter is simpler: not null, this provider, not marked for removal. There is
                    ' no ProcessAfter delay, so a failed cancel with retries left can run again on
                    ' the next round.
                    Case ProviderBase.EnumProviderServices.Order_Que_Cancel

                        Dim GetActiveOrderQue = From accountPool In Master.DataManager(DataPoolManager.EnumServicesSubTypes.Order_Que_Cancel)
                                                Where accountPool.Value.Items.Any(Function(o As OrderList) o IsNot Nothing AndAlso o.BrokerID = mBroker.ProviderID AndAlso Not o.MarkedForRemoval)

                        ' Same ranking as the placement case: the account pool whose items have
                        ' the smallest PlacementAttempt wins.
                        Dim GetPoolByAccount = GetActiveOrderQue.OrderBy(Function(v) v.Value.Items.Cast(Of OrderList).Min(Function(queuedOrder As OrderList) queuedOrder.PlacementAttempt)).FirstOrDefault

                        Dim DataAfterWhere As OrderList = Nothing

                        If Not GetPoolByAccount.Value Is Nothing Then

                            DataAfterWhere = GetPoolByAccount.Value.Items.Where(Function(queuedOrder As OrderList) queuedOrder IsNot Nothing AndAlso queuedOrder.BrokerID = mBroker.ProviderID AndAlso Not queuedOrder.MarkedForRemoval).OrderBy(Function(queuedOrder As OrderList) queuedOrder.PlacementAttempt).FirstOrDefault

                        End If

                        If DataAfterWhere IsNot Nothing Then
                            _DataRouter.ServicePath = DataPoolManager.EnumServicesSubTypes.Order_Que_Cancel
                            _DataRouter.OriginalRequestObject = DataAfterWhere.Copy
                            Dim Temp As OrderList = New OrderList

                            If TypeOf DataAfterWhere Is OrderList Then
                                Temp = DataAfterWhere.Copy
                            Else
                                Temp.CopyFrom(DataAfterWhere)
                            End If
                            ' The copy Temp is sent to the provider; marks, attempts and status go
                            ' to the queued DataAfterWhere.
                            _Response = mBroker.RequestOrderCancel(Temp)

                            _Response.ResponseStatus.Description &= String.Format(" : Order Info {0} {1} {2} {3}", DataAfterWhere.symbol, DataAfterWhere.orderAction.ToString, DataAfterWhere.orderedQuantity, DataAfterWhere.Quote)

                            Select Case _Response.ResponseStatus.Status
                                Case ProviderDataResponseStatus.EnumResponseStatus.Success,
                                     ProviderDataResponseStatus.EnumResponseStatus.Success_Although_No_DataReturned,
                                     ProviderDataResponseStatus.EnumResponseStatus.Order_State_When_Requested_Canceled,
                                     ProviderDataResponseStatus.EnumResponseStatus.Order_State_When_Requested_Filled

                                    'NOTE: The order history gets updated higher in the chain by PRIMARY BORKER
                                    'Remove this order from the queue
                                    DataAfterWhere.MarkForRemoval()
                                    Master.Applications.Monitor.LogEvent(New LogEvent($"{mBroker.AddinInfo.Title} : Cancel Order Placed", _Response.ResponseStatus.Description, "Cancel Order Placed", Master.DataSourceContext.Route.ToString, BaseMonitoring.EnumRecordStyle.PopUp, $"Placed Cancel {DataAfterWhere.orderID}"))
                                    ' On success the raw response data, not an extracted
                                    ' OrderList, is passed to ReconnectOrderHistory.
                                    Master.Applications.Order.ReconnectOrderHistory(Temp, _Response.Data)

                                    Try
                                        ' Takes the ID from the response data as an OrderBase. If
                                        ' the data is not one, the cast throws and the copy keeps
                                        ' its ID.
                                        CType(_DataRouter.OriginalRequestObject, OrderBase).orderID = CType(_Response.Data, OrderBase).orderID
                                    Catch EX As Exception

                                    End Try


                                Case Else
                                    'The trade has failed

                                    Dim _SelectedFailureAction As garleDor.Settings.OrderSetting.OrderFailedAction = Master.Applications.Config.Order.GetFailedOrderAction(_Response.ResponseStatus.Status, True)
                                    DataAfterWhere.PlacementAttempt += 1

                                    _Response.ResponseStatus.Description &= String.Format(" Failed Attempts {0}  ", DataAfterWhere.PlacementAttempt)

                                    Select Case _SelectedFailureAction

                                        Case Settings.OrderSetting.OrderFailedAction.Try_Again_Once, Settings.OrderSetting.OrderFailedAction.Try_Again_Up_To_X_Times

                                            ' Example: with Cancel_Order_Failed_Retries at 1,
                                            ' attempt 1 is retried on a later round and attempt 2
                                            ' gives up.
                                            _SaveOrderHistory = DataAfterWhere.PlacementAttempt > Master.Applications.Config.Order.Cancel_Order_Failed_Retries

                                        Case Else

                                            _SaveOrderHistory = True

                                    End Select

                                    ' Unlike the placement case, a cancel that gives up is marked
                                    ' for removal, so the purge below takes it out of its account
                                    ' pool.
                                    If _SaveOrderHistory Then DataAfterWhere.MarkForRemoval()
                                    Master.Applications.Monitor.LogEvent(New LogEvent($"{mBroker.AddinInfo.Title} : Cancel Order Failed", _Response.ResponseStatus.Description, "Cancel Order Failure", Master.DataSourceContext.Route.ToString, BaseMonitoring.EnumRecordStyle.PopUp, DataAfterWhere.orderID))

                            End Select

                            ' Purges the account's cancel pool right after the outcome. A
                            ' successful or rejected cancel is gone before the next round, while
                            ' a failed one with retries left is not marked and stays.
                            Master.DataManager.PoolsByAccount(DataPoolManager.EnumServicesSubTypes.Order_Que_Cancel, DataAfterWhere.accountID).Items.RemoveAllMarkedForRemoval()

                            ' Only reached when retries are exhausted or the action is not a
                            ' retry. The removal entry is logged under a fixed title rather than
                            ' the provider's.
                            If _SaveOrderHistory Then

                                With DataAfterWhere
                                    .orderStatus = Order.EnumOrderStatus.Rejected_By_Broker
                                    .Message = $"The order was rejected by broker. [{_Response.ResponseStatus.Status.ToString}] : {_Response.ResponseStatus.Description}"
                                End With

                                Master.Applications.Monitor.LogEvent(New LogEvent("Cancel Order Removed", _Response.ResponseStatus.Description, "Cancel Order Removed", Master.DataSourceContext.Route.ToString, BaseMonitoring.EnumRecordStyle.PopUp, DataAfterWhere.orderID))

                            End If

                        End If

                    ' Collects the distinct account IDs that have unmarked order-list requests for
                    ' this provider. These requests are not marked or removed here, so the same
                    ' accounts are asked for again on later calls.
                    Case ProviderBase.EnumProviderServices.Order_List_Request

                        Dim _GetOPQR = (From request As OrderListRequest In Master.DataManager.PoolOfOrderListRequest.Items
                                        Where request IsNot Nothing AndAlso request.BrokerID = mBroker.ProviderID AndAlso Not request.MarkedForRemoval
                                        Select request.accountID Distinct).ToList

                        If _GetOPQR.Count > 0 Then

                            _DataRouter.ServicePath = DataPoolManager.EnumServicesSubTypes.OrderListRequest

                            Dim Total_Requests = _GetOPQR.Count
                            ' The chunk is chosen by mDetail.Interval, and IncrementInterval is
                            ' given the chunk count. Example: 5 accounts with
                            ' MaximumItemsPerRequest 2 gives 3 chunks, and Interval 1 selects
                            ' accounts 3 and 4.
                            _GetOPQR = GetChunkFromList(_GetOPQR, mDetail.Interval, mDetail.MaximumItemsPerRequest)
                            mDetail.IncrementInterval(GetNumberOfIntervals(Total_Requests, mDetail.MaximumItemsPerRequest))

                            ' Only the first account of the chunk is requested. With 4 accounts
                            ' and size 2 the chunks are [a,b] and [c,d], and a call sends only a
                            ' or c.
                            _Response = mBroker.RequestOrderList(_GetOPQR(0))

                            'Note: The order history gets updated higher in the chain by processdata from provider by PRIMARY BORKER

                        End If

                    ' Takes the pool's first item whatever its provider or removal mark.
                    Case ProviderBase.EnumProviderServices.SERVICE_PROVIDER_OPTION_CHAIN_EXPIRATION_DATES

                        Dim DataAfterWhere As BaseAbstract = (From mNode In Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.OptionExpiredatesRequest).Items).FirstOrDefault

                        If DataAfterWhere IsNot Nothing Then

                            _DataRouter.ServicePath = DataPoolManager.EnumServicesSubTypes.OptionExpiredatesRequest
                            _DataRouter.OriginalRequestObject = DataAfterWhere.Copy
                            _Response = mBroker.RequestOptionChainExpirationDates(_DataRouter.OriginalRequestObject)

                            ' This method has not assigned _DataRouter.Data at this point; that
                            ' happens in the routing step. So the head of the pool is removed
                            ' right after the request, and the copy in OriginalRequestObject
                            ' carries it on.
                            If _DataRouter.Data Is Nothing Then Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.OptionExpiredatesRequest).Items.RemoveAt(0)
                        End If

                    Case ProviderBase.EnumProviderServices.SERVICE_PROVIDER_OPTION_CHAIN
                        Dim DataAfterWhere = (From mNode In Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.OptionChainRequest).Items).FirstOrDefault

                        If DataAfterWhere IsNot Nothing Then

                            _DataRouter.ServicePath = DataPoolManager.EnumServicesSubTypes.OptionChainRequest
                            _DataRouter.OriginalRequestObject = DataAfterWhere.Copy
                            _Response = mBroker.RequestOptionChain(_DataRouter.OriginalRequestObject)

                            ' Same removal of the pool head as the expiration-date case, straight
                            ' after the request.
                            If _DataRouter.Data Is Nothing Then Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.OptionChainRequest).Items.RemoveAt(0)

                        End If

                    ' The account list is requested until an account for this provider appears in
                    ' the AccountList pool.
                    Case ProviderBase.EnumProviderServices.SERVICE_PROVIDER_ACCOUNT_LIST

                        _DataRouter.ServicePath = DataPoolManager.EnumServicesSubTypes.AccountList

                        ' Once such an account exists, the detail disables itself. No response is
                        ' set, so this call returns Already_Executed.
                        If Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.AccountList).Items.Any(Function(ab As AccountBase) ab IsNot Nothing AndAlso ab.BrokerID = mBroker.ProviderID) Then
                            'We Only want to run the Account list once, therefore we disable it
                            mDetail.Disabled = True
                        Else
                            _Response = mBroker.RequestAccountList()
                        End If

                    Case ProviderBase.EnumProviderServices.SERVICE_PROVIDER_ACCOUNT_BALANCE

                        ' Only unmarked balance requests for this provider count; their account
                        ' IDs are reduced to distinct values below.
                        Dim _GetOPQR = From request As AccountBalanceRequest In Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.AccountBalanceRequest).Items
                                       Where request IsNot Nothing AndAlso request.BrokerID = mBroker.ProviderID AndAlso Not request.MarkedForRemoval
                        Dim _List = _GetOPQR.ToList

                        Dim _Accounts = (From request As AccountBalanceRequest In _List
                                         Select request.accountID).Distinct.ToList


                        If _Accounts.Count > 0 Then

                            _DataRouter.ServicePath = DataPoolManager.EnumServicesSubTypes.AccountBalanceRequest

                            Dim Total_Requests = _Accounts.Count
                            _Accounts = GetChunkFromList(_Accounts, mDetail.Interval, mDetail.MaximumItemsPerRequest)
                            mDetail.IncrementInterval(GetNumberOfIntervals(Total_Requests, mDetail.MaximumItemsPerRequest))
                            ' Only the first account of the chunk is requested, as in the
                            ' order-list case.
                            _Response = mBroker.RequestAccountBalance(_Accounts(0))

                            'Here You can remove it
                            Dim _Balances As List(Of BaseAbstract) = (From request In Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.AccountBalanceRequest).Items
                                                                      Where request IsNot Nothing AndAlso CType(request, AccountBalanceRequest).accountID = _Accounts(0)).ToList

                            ' Marks every balance request with that account ID, whatever provider
                            ' it names, because the query above filters only on accountID. The
                            ' requests are marked here but not removed.
                            _Balances.ForEach(Sub(o) o.MarkForRemoval())

                        End If

                    ' Unlike balances, there is no removal-mark filter and nothing is marked
                    ' afterwards. Pending position requests stay in the pool, and their accounts
                    ' are polled again on later calls.
                    Case ProviderBase.EnumProviderServices.SERVICE_PROVIDER_ACCOUNT_POSITION

                        Dim _GetOPQR = From request As AccountPositionRequest In Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.AccountPositionsRequest).Items
                                       Where request IsNot Nothing AndAlso request.BrokerID = mBroker.ProviderID
                        Dim _List = _GetOPQR.ToList
                        Dim _Accounts = (From request As AccountPositionRequest In _List
                                         Select request.accountID).Distinct.ToList

                        If _Accounts.Count > 0 Then

                            _DataRouter.ServicePath = DataPoolManager.EnumServicesSubTypes.AccountPositionsRequest

                            Dim Total_Requests = _Accounts.Count
                            _Accounts = GetChunkFromList(_Accounts, mDetail.Interval, mDetail.MaximumItemsPerRequest)
                            mDetail.IncrementInterval(GetNumberOfIntervals(Total_Requests, mDetail.MaximumItemsPerRequest))
                            _Response = mBroker.RequestAccountPositions(_Accounts(0))
                            ' The original request is built fresh from the account ID and this
                            ' provider's ProviderID, not copied from the pool.
                            _DataRouter.OriginalRequestObject = New AccountPositionRequest(New Abstracts.Account(_Accounts(0), mBroker.ProviderID))

                            ' An empty success becomes Success, which changes the status returned
                            ' to Content_DoWork. The routing step still needs non-null Data.
                            If _Response.ResponseStatus.Status = ProviderDataResponseStatus.EnumResponseStatus.Success_Although_No_DataReturned Then
                                _Response.ResponseStatus.Status = ProviderDataResponseStatus.EnumResponseStatus.Success
                            End If

                        End If

                    ' Subscribes to real-time quotes for every symbol in the Quote pool plus those
                    ' awaiting approval. The whole list is sent in one call, without chunking.
                    Case ProviderBase.EnumProviderServices.SubscriptionQuoteRealtime

                        Dim _Pool = Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.Quote_Pending_Approval).Items

                        Dim _GetOPQRQuo = From mNode In Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.Quote).Items Where mNode IsNot Nothing AndAlso CType(mNode, Quote).symbol <> Nothing
                        Dim _GetOPQR = From mNode In _Pool Where mNode IsNot Nothing AndAlso CType(mNode, Quote).symbol <> Nothing

                        ' The provider itself is cast to IEqualityComparer(Of BaseAbstract) and
                        ' decides which quotes are duplicates. Distinct keeps the first
                        ' occurrence, so the Quote pool's entry wins over a pending one.
                        Dim _QuoteList As List(Of Quote) = _GetOPQRQuo.Concat(_GetOPQR).Distinct(CType(mBroker, IEqualityComparer(Of BaseAbstract))).Cast(Of Quote).ToList

                        If _QuoteList.Count > 0 Then

                            _DataRouter.ServicePath = DataPoolManager.EnumServicesSubTypes.Quote

                            ' The pool is copied with ToList before marking, so the collection is
                            ' not changed while it is enumerated. RemoveAllMarkedForRemoval then
                            ' drops pending quotes that are now part of the subscription.
                            If _Pool.Count > 0 Then
                                'Remove the pending quotes that are part of this request
                                _Pool.ToList.ForEach(Sub(ox As Quote)
                                                         If ox IsNot Nothing AndAlso _QuoteList.Any(Function(x) x.IsTheSame(ox)) Then ox.MarkForRemoval()
                                                     End Sub)
                                _Pool.RemoveAllMarkedForRemoval()
                            End If

                            _Response = mBroker.RequestStreamingEquityQuotes(_QuoteList)

                        End If

                    Case ProviderBase.EnumProviderServices.SubscriptionQuoteLevel2

                        ' Every book in the pool with a quote symbol is sent on each call,
                        ' whatever provider added it. Nothing is removed.
                        Dim _Pool = Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.LimitOrderBook).Items

                        Dim _Temp = From mNode In _Pool Where mNode IsNot Nothing AndAlso CType(mNode, LimitOrderBook).Quote.symbol <> Nothing
                        Dim LimitOrderBook As List(Of garleDor.Abstracts.LimitOrderBook) = _Temp.Cast(Of garleDor.Abstracts.LimitOrderBook).ToList

                        If LimitOrderBook.Count > 0 Then

                            _DataRouter.ServicePath = DataPoolManager.EnumServicesSubTypes.LimitOrderBook
                            _Response = mBroker.RequestStreamingLimitOrderBook(LimitOrderBook)

                        End If

                    ' Collects the distinct request keys from the whole pool, with no provider
                    ' filter and no removal. Unlike the account cases, the full chunk goes to the
                    ' provider in one call.
                    Case ProviderBase.EnumProviderServices.SERVICE_PROVIDER_EQUITY_LIST

                        Dim _Pool = Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.Equity_Top_List_Request).Items

                        Dim _GetOPQR = (From mNode In _Pool Select CType(mNode, EquityTopListRequest).Key Distinct).ToList

                        If _GetOPQR.Count > 0 Then

                            _DataRouter.ServicePath = DataPoolManager.EnumServicesSubTypes.Equity_Top_List_Request

                            Dim Total_Requests = _GetOPQR.Count
                            _GetOPQR = GetChunkFromList(_GetOPQR, mDetail.Interval, mDetail.MaximumItemsPerRequest)
                            mDetail.IncrementInterval(GetNumberOfIntervals(Total_Requests, mDetail.MaximumItemsPerRequest))

                            _Response = mBroker.RequestEquityTopList(_GetOPQR)

                        End If

                    ' The three quote services share this block. Each inner case fills QuoteList
                    ' and sets IsLastStreamingEquityQuotes, and the common tail below chunks and
                    ' sends the list.
                    Case ProviderBase.EnumProviderServices.SERVICE_PROVIDER_EQUITY_QUOTE,
                         ProviderBase.EnumProviderServices.SubscriptionQuoteRequestTypeSimulatorOnly,
                         ProviderBase.EnumProviderServices.SERVICE_PROVIDER_NASDAQ_SPX

                        Dim QuoteList As New List(Of Quote)
                        Dim _Pool As GSObservableCollection = Nothing

                        Select Case mDetail.Service

                            ' Runs only when the primary provider cannot request the index symbols
                            ' itself. Otherwise the detail disables itself, QuoteList stays empty
                            ' and nothing is sent.
                            Case ProviderBase.EnumProviderServices.SERVICE_PROVIDER_NASDAQ_SPX

                                'Only do it if the primary provider doesn't support it
                                If Not Master.PrimaryProvider.SupportsDowSPNasdaqQuoteRequest Then
                                    _Pool = Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.Quote_Pending_Approval).Items
                                    Dim PrimaryProviderQuotes = From mNode In Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.Quote).Items Where mNode IsNot Nothing AndAlso CType(mNode, Quote).symbol <> Nothing

                                    ' Same merge and provider-defined de-duplication as the
                                    ' real-time case; then every symbol that is not an index
                                    ' symbol is dropped.
                                    QuoteList = PrimaryProviderQuotes.Concat(_Pool.Where(Function(q) q IsNot Nothing AndAlso CType(q, Quote).symbol <> Nothing)).Distinct(CType(mBroker, IEqualityComparer(Of BaseAbstract))).Cast(Of Quote).ToList

                                    'Keep only the Dow, SP and Nasdaq symbols
                                    UpdateProviderDowSPNasdaqData(QuoteList)

                                    IsLastStreamingEquityQuotes = True
                                Else
                                    mDetail.Disabled = True
                                End If
                            ' Same merge, but index symbols are removed when this provider is a
                            ' Broker that cannot request them. They are left to the NASDAQ_SPX
                            ' service.
                            Case ProviderBase.EnumProviderServices.SERVICE_PROVIDER_EQUITY_QUOTE

                                _Pool = Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.Quote_Pending_Approval).Items

                                Dim PrimaryProviderQuotes = From mNode In Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.Quote).Items Where mNode IsNot Nothing AndAlso CType(mNode, Quote).symbol <> Nothing
                                QuoteList = PrimaryProviderQuotes.Concat(_Pool.Where(Function(q) q IsNot Nothing AndAlso CType(q, Quote).symbol <> Nothing)).Distinct(CType(mBroker, IEqualityComparer(Of BaseAbstract))).Cast(Of Quote).ToList

                                'Remove the Dow, SP and Nasdaq symbols
                                If TypeOf mBroker Is Broker AndAlso Not CType(mBroker, Broker).SupportsDowSPNasdaqQuoteRequest Then RetriveProviderDowSPNasdaqData(QuoteList)
                                IsLastStreamingEquityQuotes = True

                            ' Reads only the Quote pool, without the symbol filter or the pending
                            ' pool. It leaves _Pool as Nothing, so no pending entries are removed
                            ' afterwards.
                            Case ProviderBase.EnumProviderServices.SubscriptionQuoteRequestTypeSimulatorOnly

                                ' When the provider is not streaming, the full list is sent on
                                ' every round.
                                Dim _IsStreaming As Boolean = mBroker.IsStreamingEquityQuotes

                                Dim _LastAddedSymbol As New Quote

                                'Its not being streamed but trying to add quotes,so quote the hell out of it, BAD Strategy
                                IsLastStreamingEquityQuotes = Not _IsStreaming

                                QuoteList = (From mNode In Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.Quote).Items Where mNode IsNot Nothing).Distinct(CType(mBroker, IEqualityComparer(Of BaseAbstract))).Cast(Of Quote).ToList

                                'Remove the Dow, SP and Nasdaq symbols
                                If TypeOf mBroker Is Broker AndAlso Not CType(mBroker, Broker).SupportsDowSPNasdaqQuoteRequest Then RetriveProviderDowSPNasdaqData(QuoteList)

                                ' While streaming, only quotes missing from _CachedQuoteList are
                                ' sent.
                                If _IsStreaming Then

                                    'Remove Cached Symbols Already in Simulator
                                    Dim _Temp As List(Of Quote) = QuoteList.Except(_CachedQuoteList).ToList

                                    ' While streaming with a non-empty cache, a round that finds
                                    ' no quote outside the cache is skipped. Example: 10 cached
                                    ' and 11 in the pool gives one new quote, so that one is sent
                                    ' and the cache becomes all 11.
                                    If (_IsStreaming AndAlso _CachedQuoteList.Count <> 0) AndAlso _Temp.Count = 0 Then
                                        IsLastStreamingEquityQuotes = False
                                    Else
                                        IsLastStreamingEquityQuotes = True
                                        ' Example: a streaming round with exactly one quote does
                                        ' not replace the cache. With an empty cache, that single
                                        ' quote is sent again on every round.
                                        If QuoteList.Count > 1 Then
                                            'We want to cache all items if its the very first time
                                            _CachedQuoteList = QuoteList.ToList
                                        End If
                                    End If

                                    ' Except uses Quote's default equality, not the provider
                                    ' comparer used for Distinct above.
                                    QuoteList = _Temp.ToList

                                End If
                        End Select

                        ' Nothing is sent, and no pending quote is removed, when the list is empty
                        ' or an inner case left the flag False.
                        If QuoteList.Count > 0 AndAlso IsLastStreamingEquityQuotes Then

                            _DataRouter.ServicePath = DataPoolManager.EnumServicesSubTypes.Quote

                            Dim Total_Requests = QuoteList.Count
                            ' Example: 25 quotes with MaximumItemsPerRequest 10 gives
                            ' GetNumberOfIntervals 3. Interval 2 sends the last 5.
                            QuoteList = GetChunkFromList(QuoteList, mDetail.Interval, mDetail.MaximumItemsPerRequest)
                            mDetail.IncrementInterval(GetNumberOfIntervals(Total_Requests, mDetail.MaximumItemsPerRequest))

                            'Remove items that have been processes
                            If _Pool IsNot Nothing Then
                                ' Only pending quotes that match the chunk actually being sent are
                                ' removed. The rest wait for the call that sends their chunk.
                                If _Pool.Count > 0 Then
                                    _Pool.ToList.ForEach(Sub(o As Quote)
                                                             If QuoteList.Any(Function(x) x.IsTheSame(o)) Then o.MarkForRemoval()
                                                         End Sub)
                                    _Pool.RemoveAllMarkedForRemoval()
                                End If
                            End If

                            _Response = mBroker.RequestEquityQuotes(QuoteList)
                        End If

                    ' Picks the first chart request that is neither marked for removal nor
                    ' ignored, one per call.
                    Case ProviderBase.EnumProviderServices.SERVICE_PROVIDER_CHARTSREQUEST

                        Dim DataAfterWhere = (From request As HistQuoteDataBaseRequest In Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.ChartsRequest).Items Where request IsNot Nothing AndAlso Not request.MarkedForRemoval AndAlso Not request.IgnoreRequest)

                        ' DataAfterWhere is a deferred query; Count runs it. The FirstQuote query
                        ' below reads the pool again after the purge.
                        If DataAfterWhere.Count > 0 Then

                            ' Items marked on earlier calls, such as requests over their limit,
                            ' are purged only when at least one usable request exists.
                            Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.ChartsRequest).Items.RemoveAllMarkedForRemoval()

                            _DataRouter.ServicePath = DataPoolManager.EnumServicesSubTypes.ChartsRequest

                            Dim FirstQuote As HistQuoteDataBaseRequest = (From request As HistQuoteDataBaseRequest In Master.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.ChartsRequest).Items Where request IsNot Nothing AndAlso Not request.MarkedForRemoval AndAlso Not request.IgnoreRequest).FirstOrDefault

                            If FirstQuote IsNot Nothing Then
                                _DataRouter.OriginalRequestObject = FirstQuote.Copy
                                ' Custom-routed quotes bypass the provider and are served by
                                ' RequestSpecialTypeChartData from an add-in.
                                If CType(_DataRouter.OriginalRequestObject, HistQuoteDataBaseRequest).Quote.IsCustomRoutedQuote Then
                                    _Response = RequestSpecialTypeChartData(_DataRouter.OriginalRequestObject)
                                Else
                                    'based on the cacheing process we can detemine if the current quote data is ok
                                    _Response = mBroker.RequestChartData(_DataRouter.OriginalRequestObject)
                                End If

                                Select Case _Response.ResponseStatus.Status
                                    Case ProviderDataResponseStatus.EnumResponseStatus.Success,
                                         ProviderDataResponseStatus.EnumResponseStatus.Success_Although_No_DataReturned,
                                         ProviderDataResponseStatus.EnumResponseStatus.Order_State_When_Requested_Canceled,
                                         ProviderDataResponseStatus.EnumResponseStatus.Order_State_When_Requested_Filled

                                        ' Any accepted status ends the request. It stays in the
                                        ' pool, only flagged as ignored below.
                                        _SaveOrderHistory = True
                                    Case Else
                                        'try 3 times
                                        FirstQuote.IncrementRequestCounter()
                                        ' Each failure bumps the request's counter. Once
                                        ' ServerRequestIsOverLimit(3) reports the limit passed,
                                        ' the request is marked and purged on a later call that
                                        ' finds other usable requests.
                                        _SaveOrderHistory = FirstQuote.ServerRequestIsOverLimit(3)

                                        'Marked for Removal if save order history  
                                        If _SaveOrderHistory Then
                                            FirstQuote.MarkForRemoval()
                                        End If

                                End Select


                                ' IgnoreRequest keeps a finished or abandoned request out of both
                                ' chart queries above.
                                If _SaveOrderHistory Then FirstQuote.IgnoreRequest = True

                            End If
                        End If

                End Select

            Catch Ex As Exception
                ' Any exception in the case logic is logged with the provider title and service
                ' name. The routing step below still runs with whatever _Response was set before
                ' the throw.
                Master.Applications.Monitor.LogEvent(New LogEvent("Broker Data Error Response - @ Exception", Ex.Message, "Exception", Master.DataSourceContext.Route.ToString, BaseMonitoring.EnumRecordStyle.PopUp, mBroker.AddinInfo.Title & " Exception " & mDetail.Service.ToString))
            End Try

            Try
                ' Routing is skipped for custom services, when no response was set, and for
                ' responses without data.
                If Not mDetail.Service = ProviderBase.EnumProviderServices.Request_Any_Custom_Service AndAlso _Response IsNot Nothing AndAlso _Response.Data IsNot Nothing Then
                    Select Case _Response.ResponseStatus.Status
                        Case ProviderDataResponseStatus.EnumResponseStatus.Success,
                             ProviderDataResponseStatus.EnumResponseStatus.Order_State_When_Requested_Canceled,
                             ProviderDataResponseStatus.EnumResponseStatus.Order_State_When_Requested_Filled
                            ' Data is attached to the router the case prepared, so
                            ' ProcessDataFromProvider sees ServicePath, OriginalRequestObject and
                            ' the result together. Any exception while routing is swallowed.
                            _DataRouter.Data = _Response.Data
                            'Update after providing the original order information
                            Master.DataManager.ProcessDataFromProvider(_DataRouter)
                        Case ProviderDataResponseStatus.EnumResponseStatus.Success_Although_No_DataReturned
                            'Nothing to route
                        Case Else
                            ' Other statuses with data are logged, not routed. The same status is
                            ' still returned below.
                            Master.Applications.Monitor.LogEvent(New LogEvent("Broker Data Error Response", _Response.ResponseStatus.Description, "Generic Error", Master.DataSourceContext.Route.ToString, BaseMonitoring.EnumRecordStyle.PopUp, mBroker.AddinInfo.Title & " " & mDetail.Service.ToString))
                    End Select
                End If
            Catch EX As Exception

            End Try

            ' Already_Executed stands for "nothing was sent" and is the value Content_DoWork
            ' passes to RequiresSleep in that case.
            If _Response Is Nothing Then Return ProviderDataResponseStatus.EnumResponseStatus.Already_Executed
            Return _Response.ResponseStatus.Status

        End Function

        ''' <summary>
        ''' Serves chart data for custom-routed quotes locally instead of from a provider. The
        ''' answer depends on the quote type.
        ''' </summary>
        Public Function RequestSpecialTypeChartData(ByVal e As HistQuoteDataBaseRequest) As ProviderDataResponse(Of HistoricalDataPointChain)

            ' Starts as Success with an empty chain. Real_Tick_Data returns exactly this, and
            ' Gemini_Bar_Data returns this with a chain built from e when no add-in matches.
            Dim _Response As ProviderDataResponse(Of HistoricalDataPointChain) = New ProviderDataResponse(Of HistoricalDataPointChain)(New HistoricalDataPointChain, ProviderDataResponseStatus.EnumResponseStatus.Success)

            Select Case e.Quote.Type
                ' SaveChartToDisk is turned off for both special types before any data is
                ' produced.
                Case Quote.Enumtype.Real_Tick_Data
                    'We dont save the data, something else saves it
                    e.SaveChartToDisk = False
                Case Quote.Enumtype.Gemini_Bar_Data

                    e.SaveChartToDisk = False

                    ' The second dot-separated segment of the symbol is used as the add-in's short
                    ' ID. A symbol without a dot throws here, and RequestData's handler logs the
                    ' exception.
                    Dim _AddinData = e.Quote.symbol.Split(".")(1)

                    _Response.Data = New HistoricalDataPointChain(e)

                    'We Need To First find the special request and load it in directly
                    For Each EachAddinInfo In Master.Applications.Strategy.StrategyOnDemandDataProvider

                        Dim _Addin As Object = Master.Applications.Strategy.LoadAddin(EachAddinInfo)
                        Dim _Input As OnDemandDataProviderInput = Master.Applications.Strategy.GetAddinInputObject(EachAddinInfo)
                        ' Add-ins whose input object does not implement the short-ID interface are
                        ' skipped. Each add-in is loaded before this check, even when it is
                        ' skipped.
                        If GetType(ISupportOnDemandDirectDataQuoteShortID).IsAssignableFrom(_Input.GetType) Then
                            ' On a match, the input is updated from the symbol starting at 4 + 1 +
                            ' ID length. Example: ABCD.XYZ.REST with ID XYZ starts at index 8, so
                            ' the input receives .REST, separator included.
                            If garleDor.Abstracts.CommonShared.StringEquals(CType(_Input, ISupportOnDemandDirectDataQuoteShortID).GetOnDemandDirectDataQuoteShortID, _AddinData) Then

                                'Found The Provider Switch
                                CType(_Input, ISupportOnDemandDirectDataQuoteShortID).UpdateInputFromQuoteSymbol(e.Quote.symbol.Substring(4 + 1 + _AddinData.Length))

                                'Execute the addin
                                Dim _Output As OnDemandDataProviderOutput = _Addin.GetData(_Input)

                                ' A reported error becomes Error_Connecting_Server with the first
                                ' problem's text. The chain then stays as created from e.
                                If _Output.Errors.HasErrors Then
                                    _Response.ResponseStatus.Description = _Output.Errors.First.Problem
                                    _Response.ResponseStatus.Status = ProviderDataResponseStatus.EnumResponseStatus.Error_Connecting_Server
                                Else
                                    _Response.Data.LoadFrom(_Output.ToHistoricalData)
                                    _Response.ResponseStatus.Status = ProviderDataResponseStatus.EnumResponseStatus.Success
                                End If

                                ' The first matching add-in answers; no later one is tried.
                                Exit For
                            End If
                        End If

                    Next


                ' Other quote types get Unknown_Data_Request_Sent with an empty chain.
                Case Else
                    'This Request should never get to the simulator
                    _Response.ResponseStatus.Status = ProviderDataResponseStatus.EnumResponseStatus.Unknown_Data_Request_Sent
                    _Response.ResponseStatus.Description = " Special quotes are only allowed : RequestSpecialTypeChartData"
            End Select


            Return _Response
        End Function

        ''' <summary>
        ''' Logs how a worker ended. An error from DoWork arrives here as e.Error; a normal exit,
        ''' cancelled or not, is logged as expected.
        ''' </summary>
        Private Sub Content_Completed(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
            'The foreachGUI call by background worker is done

            If e.Error Is Nothing Then
                Master.Applications.Monitor.LogEvent(New LogEvent("RunWorker Completed", "Normal Closing -  Cancelled=" & e.Cancelled, " No Error Report", Master.DataSourceContext.Route.ToString, BaseMonitoring.EnumRecordStyle.PopUp, "Worker completed-Expected"))
            Else
                Master.Applications.Monitor.LogEvent(New LogEvent("RunWorker Completed", e.Error.Message, " Error", Master.DataSourceContext.Route.ToString, BaseMonitoring.EnumRecordStyle.PopUp, "Worker completed-Unexpected"))
            End If

        End Sub

        Private _IsDisposed As Boolean
        ''' <summary>
        ''' Cancels every worker that has no cancellation pending yet and detaches both handlers. A
        ''' worker that is still running keeps going until it notices the flag.
        ''' </summary>
        Protected Sub Dispose(disposing As Boolean)
            If Not _IsDisposed Then
                If disposing Then
                    For Each item In Workers
                        If item.CancellationPending = False Then
                            item.CancelAsync()
                        End If
                        RemoveHandler item.DoWork, AddressOf Content_DoWork
                        RemoveHandler item.RunWorkerCompleted, AddressOf Content_Completed
                    Next
                End If
            End If
            ' Set even when disposing is False, so any later call does nothing. The Workers list
            ' itself is not cleared.
            _IsDisposed = True
        End Sub
        ''' <summary>
        ''' Public entry point for IDisposable; it always takes the disposing path.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#Region "Stream and Chart Quote Support"
        ''' <summary>
        ''' Number of chunks for n items at RequestAmt per chunk, at least 1. Example: n 7 with
        ''' RequestAmt 3 gives Ceiling(2.33) = 3, and n 0 gives 1.
        ''' </summary>
        Private Function GetNumberOfIntervals(ByVal n As Integer, ByVal RequestAmt As Integer) As Integer

            Return Math.Max(1, Math.Ceiling(n / RequestAmt))

        End Function
        ''' <summary>
        ''' Forwards a worker's progress UserState to OnUpdateData subscribers.
        ''' </summary>
        Private Sub Content_Progress(sender As Object, e As ProgressChangedEventArgs)
            RaiseEvent OnUpdateData(e.UserState)
        End Sub
        ''' <summary>
        ''' Removes the index symbols from r in place. The matches are copied with ToList first, so
        ''' r is not changed while it is enumerated.
        ''' </summary>
        Private Sub RetriveProviderDowSPNasdaqData(ByVal r As List(Of Abstracts.Quote))

            'Remove the Dow, SP and Nasdaq symbols
            r.Where(Function(q) Quote.IsDowNasdaqSPXSymbol(q.symbol)).ToList.ForEach(Sub(S) r.Remove(S))

        End Sub
        ''' <summary>
        ''' In-place opposite of the method above: keeps only index symbols. It uses the same ToList
        ''' copy before removing.
        ''' </summary>
        Private Sub UpdateProviderDowSPNasdaqData(ByVal r As List(Of Abstracts.Quote))

            'Keep only the Dow, SP and Nasdaq symbols
            r.Where(Function(q) Not Quote.IsDowNasdaqSPXSymbol(q.symbol)).ToList.ForEach(Sub(S) r.Remove(S))

        End Sub

        ''' <summary>
        ''' Removes from serviceMap every detail whose Service the primary provider also offers.
        ''' Custom-service details and details already running are kept. Start calls it before
        ''' deciding whether the map gets a worker.
        ''' </summary>
        Private Sub RetriveProviderDowSPNasdaqData(ByVal primary As Broker, ByVal provider As ProviderBase, ByVal serviceMap As ProviderServicesMap)
            'Remove from this provider's map the services the primary provider already handles
            Dim _PrimaryMapping = CType(primary, ProviderBase).GetSupportedServicesMapping
            ' Applies only when the provider is not the primary one; the primary's own map is
            ' never trimmed.
            If Not provider Is primary Then
                _PrimaryMapping.ForEach(
              Sub(e As ProviderServicesMap)
                  e.Services.ForEach(
                  Sub(bs As ProviderServicesMapDetail)
                      'bs = the primary provider's service that we are evaluating
                      serviceMap.Services.Where(Function(y) y IsNot Nothing AndAlso y.Service = bs.Service AndAlso y.Service <> ProviderBase.EnumProviderServices.Request_Any_Custom_Service AndAlso y.RunState <> ProviderServicesMapDetail.EnumRunState.Running).ToList.ForEach(Sub(bs1) serviceMap.Services.Remove(bs1))

                  End Sub)
              End Sub)
            End If

        End Sub


#End Region

    End Class

End Namespace
