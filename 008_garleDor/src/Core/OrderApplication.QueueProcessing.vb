Imports GSAIS
Imports gsCommunication
Imports gsCommunication.ASCII
Imports garleDor.Abstracts
Imports garleDor.Data.Collections
Imports garleDor.Data.DataContainers
Imports garleDor.Interfaces
Imports garleDor.Response
Imports garleDor.Root.Abstracts
Imports garleDor.Root.DataContainers
Imports System.Collections.Concurrent
Imports System.ComponentModel

Namespace Core

Partial Public NotInheritable Class OrderApplication
    Inherits BaseApplication
    Implements IAddInOrderApplicationInterface

#Region "Condition Processing"

#End Region

#Region "Status If Accurate"

#Region "Fields"

#End Region

#Region "Methods"

#Region "Utilities"

    ''' <summary>
    ''' Matches sell fills against buy fills and adds intraday market value into t, which is changed
    ''' in place and also returned. ProcessedQuantity builds up on the orders passed in, and
    ''' finished orders are filtered out, so a later call on the same orders carries on from where
    ''' this one stopped.
    ''' </summary>
    Friend Function CalculateWinLoss(ByVal Buys As List(Of OrderList), ByVal Sells As List(Of OrderList), ByVal t As IntradayDetails) As IntradayDetails

        Dim _Quote As Quote
        Dim _Quantity As Single

        ' Symbols come only from Buys, and each sell looks up its quote in this set by symbol.
        Dim _Symbols As List(Of String) = Buys.Select(Function(o) o.symbol).Distinct.ToList
        Dim _Quotes As New List(Of Quote)

        For Each s In _Symbols
            _Quotes.Add(Master.Applications.Data.GetQuoteOrAdd(s))
        Next

        'Loop through all Sell orders that are not fully processed
        For Each x In Sells.Where(Function(o) Not o.ProcessedQuantityComplete).ToList

            _Quote = _Quotes.FirstOrDefault(Function(q) q.symbol = x.symbol)

            ' A quote Multiplier of zero or less skips the whole sell, so none of the buys are
            ' touched for it.
            If _Quote.Multiplier > 0 Then

                'Match against all Buy orders that are not fully processed
                For Each y In Buys.Where(Function(o) Not o.ProcessedQuantityComplete).ToList

                    ' The unfinished buys are snapshotted once per sell, before any of them is
                    ' matched. A buy is matched only when this sell can reverse it.
                    If x.CanReverseTransactionIgnoreQuantity(y) Then

                        If _Quote IsNot Nothing Then
                            ' Both orders get the same multiplier before their market values are
                            ' taken below.
                            y.Quote.Multiplier = _Quote.Multiplier
                            x.Quote.Multiplier = _Quote.Multiplier
                        End If

                        ' The matched amount is the smaller of the two filled quantities, not of
                        ' what is left unprocessed. Example: a sell filled 100 against a buy
                        ' filled 60 gives 60, which is added to both ProcessedQuantity values.
                        _Quantity = Math.Min(x.filledQuantity, y.filledQuantity)

                        y.ProcessedQuantity += _Quantity
                        x.ProcessedQuantity += _Quantity

                        ' Market value is added only when the match finishes at least one side. A
                        ' match that finishes neither side raises the processed quantities but
                        ' adds nothing to IntradayMarketValue. Once the sell is finished, the
                        ' remaining buys are skipped and the next sell starts.
                        If x.ProcessedQuantityComplete OrElse y.ProcessedQuantityComplete Then
                            t.IntradayMarketValue += y.GetMarketValueBasedOnEnterExit(_Quantity) + x.GetMarketValueBasedOnEnterExit(_Quantity)
                            If x.ProcessedQuantityComplete Then Exit For
                        End If

                    End If

                Next

            End If

        Next

        ' These counts include every order passed in, matched or not.
        t.Buys = Buys.Count
        t.Sells = Sells.Count

        Return t

    End Function

#End Region

#End Region
#End Region

    ''' <summary>
    ''' Copies the new order's ID and status onto OriginalOrder. When a root order exists, it also
    ''' records OriginalOrder in the root's order history.
    ''' </summary>
    Friend Sub ReconnectOrderHistory(ByVal OriginalOrder As OrderBase, ByVal NewlyPlacedOrder As OrderList)

        Try

            ' The root is looked up before orderId is overwritten below, so the lookup sees the
            ' original order as it was passed in.
            Dim RootOrder As Order = GetRootOrder(OriginalOrder)

            OriginalOrder.orderId = NewlyPlacedOrder.orderId
            OriginalOrder.orderStatus = NewlyPlacedOrder.orderStatus

            If RootOrder IsNot Nothing Then

                ' A failure while adding history is swallowed here, and the ID and status copied
                ' above stay in place.
                Try
                    RootOrder.AddOrderHistory(OriginalOrder)
                    ' If no history entry matches, _RecentlyAdded is Nothing and the next line
                    ' throws into the inner Catch.
                    Dim _RecentlyAdded As OrderHistoryReference = RootOrder.OrderHistory.Where(Function(a) a.orderId = OriginalOrder.orderId).FirstOrDefault
                    _RecentlyAdded.orderId = NewlyPlacedOrder.orderId

                Catch
                End Try

            End If

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Handles one pending intraday request for the account ID A.
    ''' </summary>
    Private Sub ProcessIntradayRequest(ByVal A As String)

        Try
            ' An exception from the membership check is ignored, and processing goes on as if A
            ' were pending.
            If Not _IntradayRequest.Contains(A) Then Return
        Catch
        End Try

        ' A failed calculation raises no update and keeps the request for the next pass; the
        ' other accounts' requests still run.
        Try
            CalculateWinLoss(A)
        Catch
            Return
        End Try
        Try
            _IntradayRequest.Remove(A)
        Catch
        End Try
        Try
            ' Listeners are told only after the request has been removed. An exception from a
            ' handler is swallowed.
            RaiseEvent OnIntradayDetailsUpdated(A)
        Catch
        End Try
    End Sub

    Private Sub CheckWinLossCalculation()
        ' With nothing pending there is no work; otherwise each pending account is handled in
        ' turn.
        If _IntradayRequest.Count = 0 Then Return
        Try
            ' Any exception ends the pass silently. Requests not yet removed stay pending for the
            ' next call.
            For Each Z In _IntradayRequest
                ProcessIntradayRequest(Z)
            Next
        Catch ex As Exception
        End Try
    End Sub

#Region "Intraday Details"

    ''' <summary>
    ''' An account that already has stored intraday values is queued only if RequiresUpdate reports
    ''' a change for this balance. An account with nothing stored is always queued.
    ''' </summary>
    Friend Sub RequestIntradayUpdate(ByVal a As AccountBalance)

        If _IntradayValues.ContainsKey(a.accountID) Then
            If _IntradayValues(a.accountID).RequiresUpdate(a) Then RequestIntradayUpdate(a.accountID)
        Else
            RequestIntradayUpdate(a.accountID)
        End If

    End Sub

    Friend Sub RequestIntradayUpdate(ByVal AccountID As String)
        _IntradayRequest.Add(AccountID)
    End Sub

    Friend Function GetIntradayDetail(ByVal AccountID As String) As IntradayDetails

        ' Never returns Nothing. The fresh IntradayDetails given for an unknown account is not
        ' stored, so changes made to it are not kept.
        If _IntradayValues.ContainsKey(AccountID) Then Return _IntradayValues(AccountID) Else Return New IntradayDetails

    End Function

    Private Function CreateIntradayID() As String

        ' Each call gives a new GUID string.
        Return Guid.NewGuid.ToString()

    End Function

#End Region



    ''' <summary>
    ''' Removes from the pool every item that is an AccountBase flagged as a practice account. All
    ''' other items stay, and a Nothing pool is left alone.
    ''' </summary>
    Friend Sub RemovePracticeListData(ByVal o As DataPool)

        If o IsNot Nothing Then

            ' TryCast gives Nothing for non-AccountBase items, and Where treats that as False. The
            ' matches are copied to a list first, so removing them does not change the sequence
            ' being filtered.
            o.Items.Where(Function(a) TryCast(a, AccountBase)?.IsPracticeAccount).ToList.ForEach(Sub(x) o.Items.Remove(x))

        End If
    End Sub

    ''' <summary>
    ''' Runs the pool-level removal on each pool of type t whose key Account.IsPracticeAccount
    ''' accepts. An exception stops the remaining pools with no report.
    ''' </summary>
    Friend Sub RemovePracticeListData(ByVal t As DataPoolManager.EnumServicesSubTypes)

        Try
            For Each y In Master.DataManager(t)
                If Account.IsPracticeAccount(y.Key) Then RemovePracticeListData(y.Value)
            Next
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Opens a fixed-size dialog preloaded with all practice accounts, then clears the orders of
    ''' whatever is still selected when the dialog is confirmed. Cancelling or an empty selection
    ''' clears nothing.
    ''' </summary>
    Friend Sub ClearPracticeOrdersByUI(ByVal uc As Windows.Controls.UserControl)
        Dim t As New PracticeOrderAccountSelection
        t.SelectedAccounts = Master.Applications.Account.GetPracticeAccounts
        t.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        t.WindowStyle = Windows.WindowStyle.ToolWindow
        t.Width = 350
        t.Height = 200
        t.ResizeMode = Windows.ResizeMode.NoResize
        If t.ShowDialog Then
            If t.SelectedAccounts.Count > 0 Then
                ClearSelectedPracticeOrdersByAccount(t.SelectedAccounts)
            End If
        End If
        ' The selection list is emptied whatever the dialog result.
        t.SelectedAccounts.Clear()
    End Sub

    ''' <summary>
    ''' Takes the practice accounts from the master that GetRealMaster returns for the current
    ''' DataSourceRoute, and raises the activity alert if a pool was cleared.
    ''' </summary>
    Public Function ClearPracticeOrders() As BasicResponse Implements IAddInOrderApplicationInterface.ClearPracticeOrders

        Return ClearSelectedPracticeOrdersByAccount(Master.GetRealMaster(Master.DataSourceRoute).Applications.Account.GetPracticeAccounts)

    End Function

    ''' <summary>
    ''' Uses the same accounts as ClearPracticeOrders, but raises no activity alert.
    ''' </summary>
    Public Function ClearPracticeOrdersNoAlert() As BasicResponse Implements IAddInOrderApplicationInterface.ClearPracticeOrdersNoAlert

        Return ClearSelectedPracticeOrdersByAccountOptions(Master.GetRealMaster(Master.DataSourceRoute).Applications.Account.GetPracticeAccounts, False)

    End Function


    Public Function ClearSelectedPracticeOrdersByAccount(ByVal l As List(Of Account)) As BasicResponse

        Return ClearSelectedPracticeOrdersByAccountOptions(l, True)

    End Function

    ''' <summary>
    ''' For each practice account in l, strips practice items from its order queue and order list
    ''' pools, drops its stored intraday values and queues a fresh calculation. Accounts not flagged
    ''' as practice are skipped.
    ''' </summary>
    Public Function ClearSelectedPracticeOrdersByAccountOptions(ByVal l As List(Of Account), ByVal AlertActivity As Boolean) As BasicResponse

        Dim t As New BasicResponse
        Try

            Dim vComp As Boolean


            ' The pool types are held as Integer and cast back to the enum when the pools are
            ' looked up.
            Dim dtl As New List(Of Integer)
            With dtl
                .Add(DataPoolManager.EnumServicesSubTypes.Order_Que)
                .Add(DataPoolManager.EnumServicesSubTypes.OrderList)
            End With


            For Each o In l

                If o.IsPracticeAccount Then

                    For Each x In dtl

                        ' When no pool has this account ID as its key, FirstOrDefault returns an
                        ' empty pair whose Value is Nothing, and the pool is skipped.
                        Dim _DataPool As DataPool = Master.DataManager(CType(x, DataPoolManager.EnumServicesSubTypes)).Where(Function(k As KeyValuePair(Of String, DataPool)) k.Key = o.accountID).FirstOrDefault.Value

                        If _DataPool IsNot Nothing Then
                            RemovePracticeListData(_DataPool)
                            ' vComp records that a pool was found, not that any item was removed
                            ' from it.
                            vComp = True
                        End If

                    Next

                    ' Until values are stored again, GetIntradayDetail returns a new empty
                    ' IntradayDetails for this account.
                    If _IntradayValues.ContainsKey(o.AccountID) Then _IntradayValues.Remove(o.AccountID)

                    RequestIntradayUpdate(o.AccountID)

                End If

            Next


            ' The alert needs both a found pool and AlertActivity set to True.
            If vComp = True AndAlso AlertActivity Then Master.Applications.Messaging.AlertActivity(ActivityEvent.EnumActivityEventType.Orders_Practice_Orders_Removed)


        Catch ex As Exception
            ' The first exception stops the remaining accounts and is returned in the response.
            t.AddError(ex)

        End Try


        ' The event is raised even when an error was recorded.
        RaiseEvent OnClearPracticeOrders()

        Return t

    End Function


#Region "Order Que Processing"

#Region "Account Grouped Orders"


    ''' <summary>
    ''' Fans one grouped order out into one order per account in A.Accounts, and places each through
    ''' PlaceOrder.
    ''' </summary>
    Private Sub ProcessNewOrderData(ByVal A As Order)

        For Each w In A.Accounts

            ' Each copy loses its conditions and gets a new GUID, so it is distinct from A and
            ' from the other copies. It is unmarked, so it is not removed along with A, which the
            ' caller marks right after. Its accounts are cleared so it holds only account w.
            Dim t = A.Copy
            With t
                .DropAllConditions()
                .RenewGUID()
                .MarkedForRemoval = False
                .Accounts.Clear()
                .AlignAccountInfo(w)

            End With

            PlaceOrder(t)

        Next


    End Sub

    ''' <summary>
    ''' Returns True when the pass for any account handled a grouped order.
    ''' </summary>
    Friend Function ProcessAccountGroupedOrders() As Boolean

        'Process All Account Grouped Orders
        ProcessAccountGroupedOrders = False

        For Each X In Master.DataManager(DataPoolManager.EnumServicesSubTypes.Order_Que)

            ' Or, unlike OrElse, evaluates both sides, so every account is processed even after
            ' one has returned True.
            ProcessAccountGroupedOrders = ProcessAccountGroupedOrders(X.Key) Or ProcessAccountGroupedOrders


        Next

    End Function

    ''' <summary>
    ''' Handles queued orders that carry a group of accounts. Each one is fanned out into
    ''' per-account orders, then the grouped original is cancel-requested, marked for removal and
    ''' marked dirty.
    ''' </summary>
    Friend Function ProcessAccountGroupedOrders(ByVal AccountID As String) As Boolean

        ProcessAccountGroupedOrders = False

        Master.Applications.Monitor.StartBenchmarkSimple("ProcessAccountGroupedOrders")

        Dim _Object As DataPool = Master.DataManager.PoolOfOrderQue(AccountID)

        ' LoopingStart and LoopingEnd bracket the pass. LoopingEnd sits after the Catch, so it
        ' runs even when an order throws.
        _Object.Items.LoopingStart()

        Try
            ' The ?. results are Nullable Boolean. An item that is not an Order gives Nothing and
            ' is left out.
            Dim _Objects = _Object.Items.Where(Function(o) TryCast(o, Order)?.IsGroupedAccount AndAlso TryCast(o, Order)?.IsQueued)
            ' The filtered set is materialised before any order is changed.
            _Objects.ToList.ForEach(Sub(o)
                                        'Process Account Grouped Orders
                                        With CType(o, Order)

                                            ' The per-account copies are made before the original
                                            ' is cancelled, so they are copied from its unchanged
                                            ' data.
                                            ProcessNewOrderData(o)

                                            'Place A reject status on the main record
                                            .RequestCancel()
                                            o.MarkForRemoval()
                                            o.MarkIsDirty()
                                            ProcessAccountGroupedOrders = True

                                        End With
                                    End Sub)
        Catch ex As Exception
            ' Errors are logged and not rethrown, and orders handled before the failure keep their
            ' changes.
            Master.Applications.Monitor.LogEvent(New LogEvent("Process Account Grouped Orders", ex.Message, "CAT", Master.DataSourceContext.Route.ToString, BaseMonitoring.EnumRecordStyle.DTLE_Circumstance, "ERR770401"))

        End Try

        _Object.Items.LoopingEnd()
        Master.Applications.Monitor.StopBenchmark("ProcessAccountGroupedOrders")


    End Function

#End Region

#Region "Non Account Grouped Orders"

    'Processing of orders in the order que that are part of a Conditional Order
    Friend Function ProcessNonAccountGroupedOrders() As Boolean

        ProcessNonAccountGroupedOrders = False

        Dim _Que = Master.DataManager(DataPoolManager.EnumServicesSubTypes.Order_Que)

        ' Each queue pool is processed, and the results are combined with Or so that no pool is
        ' skipped.
        _Que.ForEach(Sub(y) ProcessNonAccountGroupedOrders = ProcessNonAccountGroupedOrders(y.Key) Or ProcessNonAccountGroupedOrders)


    End Function

    Friend Function ProcessNonAccountGroupedOrders(ByVal AccountID As String) As Boolean

        Master.Applications.Monitor.StartBenchmarkSimple("ProcessNonAccountGroupedOrders")

        ProcessNonAccountGroupedOrders = False

        Dim _Object As DataPool = Master.DataManager.PoolOfOrderQue(AccountID)

        _Object.Items.LoopingStart()

        Try

            Dim _Count As Integer = _Object.Items.Count

            ' Count is read once. The pool's orders are then processed by index in parallel, and
            ' the flag is True if any order reports a change.
            If _Count > 0 Then System.Threading.Tasks.Parallel.For(0, _Count, Sub(x) ProcessNonAccountGroupedOrders = ProcessNonAccountGroupedOrder(_Object.Items(x)) Or ProcessNonAccountGroupedOrders)

        Catch ex As Exception
            Master.Applications.Monitor.LogEvent(New LogEvent("Process Non Account Grouped Orders", ex.Message, "CAT", Master.DataSourceContext.Route.ToString, BaseMonitoring.EnumRecordStyle.DTLE_Circumstance, "ERR50002"))
        End Try

        _Object.Items.LoopingEnd()

        Master.Applications.Monitor.StopBenchmark("ProcessNonAccountGroupedOrders")

    End Function

    ''' <summary>
    ''' Runs one queued order according to its type once its conditions pass. Returns True when a
    ''' change to the queue is reported.
    ''' </summary>
    Friend Function ProcessNonAccountGroupedOrder(ByVal o As Order) As Boolean

        Dim _Return As Boolean = False

        Try

            ' An order with cancel conditions that fail validation is left untouched. For such
            ' orders, ValidateCondition runs twice, here and again below.
            If o.HasCancelConditions Then

                If Not ValidateCondition(o) Then Return False

            End If

            ' Orders already marked for removal are ignored.
            If o.MarkedForRemoval Then Return False

            'Process Conditional Orders

            If ValidateCondition(o) Then

                Select Case o.orderType

                    Case OrderBase.EnumOrderType.CAT_Status_Order

                        ' A status order is placed only when its price condition holds, and this
                        ' is not reported as a change.
                        If IsPriceConditionMet(o) Then PlacePriceConditionOrder(o)


                    Case OrderBase.EnumOrderType.CAT_Strategy

                        ' Each member order goes through this same method. The members are then
                        ' cleared and the strategy's conditions dropped.
                        o.Orders.ToList.ForEach(Sub(y) _Return = ProcessNonAccountGroupedOrder(y))
                        o.Orders.Clear()
                        o.DropAllConditions()

                        'This order will be eliminated if all the member orders are processed
                        If Not o.HasOrders Then

                            With o

                                ' With no members left, the strategy itself is cancel-requested,
                                ' marked for removal and marked dirty, and this is reported as a
                                ' change.
                                .RequestCancel()
                                .MarkForRemoval()
                                .MarkIsDirty()

                            End With

                            _Return = True

                        End If


                    Case OrderBase.EnumOrderType.CAT_CrossOver

                        ' A crossover is cancelled and replaced only when CanProcessCrossOver
                        ' allows it, and this is not reported as a change.
                        If CanProcessCrossOver(o) Then CancelAndReplace(o)

                    Case Else

                        'A root whose legs have not started yet sends its first legs; a started root (a folder, going on through its legs' responses) sends the legs a response cleared to go but their price held
                        If o.HasOrders AndAlso (Not o.IsFolder OrElse o.Orders.Any(Function(p) p.IgnoreAssociatedOrderNumber)) Then _Return = ProcessQueContingentOrderToMT4(o) Or _Return

                End Select

                ' Runs for every order type once conditions pass, removing the entries in o that
                ' the branch above marked for removal.
                o.RemoveAllMarkedForRemoval()

            End If

        Catch ex As Exception
            ' The error is logged, and the result reached so far is returned.
            Master.Applications.Monitor.LogEvent(New LogEvent("Process Non Account Grouped Orders", ex.Message, "CAT", Master.DataSourceContext.Route.ToString, BaseMonitoring.EnumRecordStyle.DTLE_Circumstance, "ERR50674066"))
        End Try

        Return _Return

    End Function


    ''' <summary>
    ''' Deletes the file at path A if it exists. Any IO error is swallowed.
    ''' </summary>
    Private Sub DeleteDocument(ByVal A As String)

        Try
            If IO.File.Exists(A) Then IO.File.Delete(A)
        Catch
        End Try

    End Sub

#End Region

#End Region

#Region "Cancel All Orders Cancelled By Account"

    ''' <summary>
    ''' Runs the cancel cleanup for each order queue pool. Returns True if any account had
    ''' cancel-requested orders.
    ''' </summary>
    Friend Function CancelAllOrdersCancelledByConditions() As Boolean

        CancelAllOrdersCancelledByConditions = False

        Dim _Orders = Master.DataManager(DataPoolManager.EnumServicesSubTypes.Order_Que)

        For Each Z In _Orders


            CancelAllOrdersCancelledByConditions = CancelAllOrdersCancelledByConditions(Z.Key) Or CancelAllOrdersCancelledByConditions


        Next

    End Function

    Friend Function CancelAllOrdersCancelledByConditions(ByVal AccountID As String) As Boolean

        CancelAllOrdersCancelledByConditions = False

        ' The whole pass is skipped unless HasCancelAllOrdersCancelledByConditions is set.
        If HasCancelAllOrdersCancelledByConditions Then

            Dim _Objects = Master.DataManager.PoolOfOrderQue(AccountID).Items

            Master.Applications.Monitor.StartBenchmarkSimple("CancelAllOrdersCancelledByConditions")

            _Objects.LoopingStart()
            Try

                'Loop through all orders where a cancel is requested by any type
                _Objects.Where(Function(t) TryCast(t, Order)?.IsCancelRequestedByAnyType).ToList.ForEach(Sub(y)
                                                                                                             ' Set as soon as one cancel-requested order is
                                                                                                             ' found.
                                                                                                             CancelAllOrdersCancelledByConditions = True
                                                                                                             With CType(y, Order)


                                                                                                                 ' The strategy members and conditions are removed,
                                                                                                                 ' and LastAssociatedOrderStatus records that they
                                                                                                                 ' were cancelled by conditions.
                                                                                                                 .DropAllOrdersInStrategy()
                                                                                                                 .DropAllConditions()
                                                                                                                 .LastAssociatedOrderStatus = OrderBase.EnumOrderStatus.AllOrdersCancelledByConditions


                                                                                                             End With
                                                                                                         End Sub)

                ' Cleared only when the loop completes without an exception. After an exception
                ' the flag stays set, and the next call tries again.
                HasCancelAllOrdersCancelledByConditions = False

            Catch ex As Exception
            End Try
            ' Runs whether or not the loop threw.
            _Objects.LoopingEnd()

            Master.Applications.Monitor.StopBenchmark("CancelAllOrdersCancelledByConditions")


        End If

    End Function

#End Region

#Region "Process Background Service"

    ''' <summary>
    ''' Builds a DataRouter tagged for order processing as a system processor, with no data, then
    ''' runs one cycle. The cycle does the cancel cleanup, the grouped fan-out, the conditional
    ''' processing, an optional save and the intraday calculation.
    ''' </summary>
    Friend Function ProcessBackGroundService() As DataRouter

        ProcessBackGroundService = New DataRouter(DataPoolManager.EnumServicesSubTypes.NDR_Order_Processing, Nothing, DataRouter.EnumDataRouterType.System_Processor)

        'Check all orders that need to be cancelled
        'This is often the result of orders that are a part of a strategy that one of the orders is cancelled as a result of one specific order being cancelled based upon a condition

        Dim _MustSave As Boolean = False

        If CancelAllOrdersCancelledByConditions() Then _MustSave = True

        'Check for account grouped order processing
        If ProcessAccountGroupedOrders() Then _MustSave = True

        'Check Non account grouped order processing
        If ProcessNonAccountGroupedOrders() Then _MustSave = True

        ' Each pass runs regardless of the others' results. The queue is saved once, and only if
        ' at least one pass reported a change.
        If _MustSave Then SaveOrderQue()

        'Work out the intraday profit and loss of the accounts that asked for it
        CheckWinLossCalculation()

    End Function

#End Region

#Region "New Fields"

    ''' <summary>
    ''' Shows a message when nothing is selected or the item cannot be modified. Otherwise it builds
    ''' an editable Order and raises OnModifyOrder with it.
    ''' </summary>
    Friend Sub ShowModifyOrderDialog(ByVal o As OrderList)

        If o Is Nothing Then

            MessagePlusBox.Show("Please select item to modify.")

        ElseIf Not o.CanModify Then

            MessagePlusBox.Show("This item cannot be modified. Please check item status.")

        Else

            Dim t As New Order
            With t

                ' t is a new Order filled from the saved form of the list entry's converted order.
                .Load(o.ConvertToOrder.Save())
                ' The routing destination and account are set after Load, so they come straight
                ' from o.
                .routingDestination = o.routingDestination
                .accountID = o.accountID

            End With

            AlertModifyOrder(t)

        End If

    End Sub

    Private Sub AlertModifyOrder(ByVal A As Order)

        RaiseEvent OnModifyOrder(A)

    End Sub

#End Region

#Region "Called From ActionMenu_Command"

    ''' <summary>
    ''' Errors is cleared first, so it holds only this command's results. Command values other than
    ''' those below do nothing.
    ''' </summary>
    Friend Sub ProcessCommand(ByVal o As AccountBase, ByVal t As OrderCommand.EnumOrderCommands, s As DataPoolManager.EnumServicesSubTypes)

        Errors.Clear()

        If o Is Nothing Then

            Errors.Add("No item selected to process.")

        Else

            Select Case t

                Case OrderCommand.EnumOrderCommands.Cancel, OrderCommand.EnumOrderCommands.CancelAll
                    ' Cancel and CancelAll take the same path. CType throws if o is not an
                    ' OrderBase, while the modify path uses TryCast, so an item that is not an
                    ' OrderList ends in the "select item" message.
                    CancelOrder(CType(o, OrderBase), s)

                Case OrderCommand.EnumOrderCommands.Modify
                    ShowModifyOrderDialog(TryCast(o, OrderList))

            End Select

        End If

    End Sub

#End Region

    ''' <summary>
    ''' Set only by SuspendOrderProcessing and ResumeOrderProcessing, which do nothing but change
    ''' this flag.
    ''' </summary>
    Public ReadOnly Property CanProcessOrders As Boolean Implements IAddInOrderApplicationInterface.CanProcessOrders
        Get
            Return _CanProcessOrders
        End Get
    End Property

    Friend Sub SuspendOrderProcessing()
        _CanProcessOrders = False
    End Sub

    Friend Sub ResumeOrderProcessing()
        _CanProcessOrders = True
    End Sub


End Class

End Namespace
