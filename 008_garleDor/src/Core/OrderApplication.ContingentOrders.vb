' Handles downstream responses for contingent (grouped) orders held in the order queue, and
' chooses, transforms and queues the next child order. ProcessQueContingentOrderToMT4 picks
' eligible children of a queued order, gates them with CanProcessNextQueOrderResponse, link-price
' offsets, expiry and PriceMeetsCondition, then hands each one to
' TransformOrderToGroupAndConvertToPartialor. That method copies the child into a working order,
' records it in the parent's history and either queues it or runs its cancel or flatten command.
' UpdateQueContingentOrder later prunes or unpacks the parent's children according to the
' historical order's group type and pending behavior. The parent's Orders collection and its
' marked-for-removal flags are shared state, and RemoveAllMarkedForRemoval must run after marking
' for a change to take effect.
#Region "Option"
Option Explicit On
#End Region

#Region "Imports"

Imports System
Imports System.Data.SqlClient
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Data.DataContainers
Imports garleDor.Interfaces
Imports garleDor.Response
Imports garleDor.Data
Imports System.Collections.Concurrent
Imports CSharpAPI
Imports System.Linq
Imports System.Threading.Tasks
Imports garleDor.Data.DataAdapters

#End Region

Namespace Core

#Region "OrderApps"

#Region "OrderApp1_java"


    Partial Public NotInheritable Class OrderApplication
        Inherits BaseApplication
        Implements IAddInOrderApplicationInterface

#Region "Actions"


#Region "GetSymbols"

        ''' <summary>
        ''' Returns the order's own symbol when it has one. Otherwise it collects the distinct
        ''' symbols from the root order's history, so a blank-symbol group order yields every symbol
        ''' its children traded. If no root order is found, the list is empty.
        ''' </summary>
        Private Function GetSymbols(inputOrder As Order) As List(Of String)
            Dim symbolList As New List(Of String)
            If String.IsNullOrEmpty(inputOrder.symbol) Then
                Dim rootOrder As Order = GetRootOrder(inputOrder)
                If (rootOrder IsNot Nothing) Then
                    ' Distinct keeps a symbol that appears in several history entries only once;
                    ' the list keeps first-seen order.
                    symbolList.AddRange(rootOrder.OrderHistory.Select(Function(p) p.symbol).Distinct.ToList())
                End If
            Else
                symbolList.Add(inputOrder.symbol)
            End If
            Return symbolList
        End Function

#End Region

#Region "RemoveInternal"

        ''' <summary>
        ''' Searches the account's queue pool for an item with a matching GUID and casts it to
        ''' Order. Any exception raised by the pool lookup or the cast is swallowed and returns
        ''' Nothing, so callers must treat Nothing as "not found".
        ''' </summary>
        Public Function GetQueuedOrderByGUIDDirect(GUID As String, AccountId As String) As Order
            Try
                Return CType(Master.DataManager.PoolOfOrderQue(AccountId).Items.FirstOrDefault(Function(p) p.ItemGUID = GUID), Order)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Wraps the direct lookup in a GenericResponse, so a miss is reported as an error entry
        ''' rather than as an exception.
        ''' </summary>
        Public Function GetQueuedOrderByGUID(GUID As String, AccountId As String) As garleDor.Response.GenericResponse(Of garleDor.Abstracts.Order)
            Dim genericResponse As New garleDor.Response.GenericResponse(Of garleDor.Abstracts.Order)
            ' In VB, comparing a String with Nothing treats Nothing as an empty string, so both a
            ' Nothing and an empty GUID skip the lookup and end with the "Order not found" error.
            If (GUID <> Nothing) Then
                genericResponse.Data = GetQueuedOrderByGUIDDirect(GUID, AccountId)
            End If
            If (genericResponse.Data Is Nothing) Then
                genericResponse.Errors.Add("Order not found")
            End If
            Return genericResponse
        End Function


#End Region

#Region "Order Responses"

#Region "OrderResponseV2 ..."


#Region "UpdateQueContingentOrder"

        'Updates a contingent order in the que when a downstream server response has been received
        Private Sub UpdateQueContingentOrder(QueOrder As Order, CheckOrder As OrderList)
            ' Purges children that earlier passes marked, so the HasOrders checks below see only
            ' live children.
            QueOrder.RemoveAllMarkedForRemoval()

            ' The response is matched to the parent's history by order id; with no match, the
            ' behavior defaults to KeepPending and the group-type pruning is skipped.
            Dim historicalOrder As Order = QueOrder.GetHistoricalOrderByOrderID(CheckOrder.orderId)
            Dim pob As Abstracts.OrderBase.EnumPendingOrderBehavior = Abstracts.OrderBase.EnumPendingOrderBehavior.KeepPending
            If historicalOrder IsNot Nothing Then
                pob = historicalOrder.PendingOrderBehavior
            End If
            'CASE Scale
            If QueOrder.HasOrders AndAlso historicalOrder IsNot Nothing Then

                ' The historical order's group type decides which of the parent's children
                ' survive. KeepPending removes siblings that are no longer needed, and unpacking
                ' promotes the children held in folders so they become candidates for the next
                ' step.
                Select Case historicalOrder.groupOrderType
                    Case OrderBaseSupersub.EnumGroupOrderType.OSO_Groups
                        'The historycal order is the root order of the OSO Group
                        If pob = Abstracts.OrderBase.EnumPendingOrderBehavior.KeepPending Then
                            ' For OSO groups only the non-folder children are dropped, so the
                            ' folders that hold the next legs remain to be unpacked.
                            QueOrder.MarkNonFolderChildOrdersForRemoval()
                        End If
                        QueOrder.UnpackInnerFolderOrders()
                    Case OrderBaseSupersub.EnumGroupOrderType.SingleOrder
                        If pob = Abstracts.OrderBase.EnumPendingOrderBehavior.KeepPending Then
                            ' A single order under KeepPending drops every child, folders
                            ' included.
                            QueOrder.MarkChildOrdersForRemoval()
                        End If
                    Case OrderBaseSupersub.EnumGroupOrderType.MESO_Groups
                        ' MESO groups never prune here; they only unpack.
                        QueOrder.UnpackInnerFolderOrders()
                    Case Else
                        ' An entering trade unpacks its follow-up legs directly. An exiting trade
                        ' first drops the non-folder siblings that share its parent GUID, under
                        ' KeepPending only, then unpacks.
                        If historicalOrder IsNot Nothing Then
                            If historicalOrder.IsEnteringTrade Then
                                QueOrder.UnpackInnerFolderOrders()
                            Else
                                If pob = Abstracts.OrderBase.EnumPendingOrderBehavior.KeepPending Then
                                    QueOrder.MarkNonFolderChildOrdersForRemovalByParentID(historicalOrder.ParentGUID)
                                End If
                                QueOrder.UnpackInnerFolderOrders()
                            End If
                        End If

                End Select

            End If

            ' Applies the removals marked in the Select above before children are counted again.
            QueOrder.RemoveAllMarkedForRemoval()

            'Update the Robot
            If historicalOrder IsNot Nothing AndAlso historicalOrder.IsRobotOrder Then
                ' When the robot group has no children left, its robot info is cleared and it
                ' returns to Robot_Working before the robot is notified.
                If Not QueOrder.HasOrders Then
                    QueOrder.RemoveRobotInfo()
                    QueOrder.LastAssociatedOrderStatus = Abstracts.OrderBase.EnumOrderStatus.Robot_Working
                    QueOrder.GroupPartiallyProcessed = False
                End If
                ' The last argument tells the robot whether this response finished the group,
                ' meaning no children remain.
                Master.Applications.Robot.ProcessOrderResponse(CheckOrder, historicalOrder, Not QueOrder.HasOrders)
            End If


            ' A non-robot parent with no children is marked for removal; a parent with children
            ' remains with status NotSet, waiting for the next response.
            If Not QueOrder.HasOrders Then
                If QueOrder.IsRobotOrder Then
                    QueOrder.RemoveRobotInfo()
                    QueOrder.LastAssociatedOrderStatus = Abstracts.OrderBase.EnumOrderStatus.Robot_Working
                Else
                    QueOrder.LastAssociatedOrderStatus = Abstracts.OrderBase.EnumOrderStatus.NotSet
                    QueOrder.MarkForRemoval()
                End If
            Else
                QueOrder.LastAssociatedOrderStatus = Abstracts.OrderBase.EnumOrderStatus.NotSet
            End If
            ' Expiry is switched off on every path, so an expiry copied from a child in an earlier
            ' pass no longer applies to the parent.
            QueOrder.UseExpires = False
        End Sub


#End Region

#Region "TransformOrderToGroupAndConvertToPartialor"

        'Takes a simple or group order and splits it into the next entering trade, or the next exiting trade
        Private Sub TransformOrderToGroupAndConvertToPartialor(QueOrder As Order, CheckOrder As Order)
            ' A child that was already consumed only flags the parent as partially processed and
            ' dirty, and turns it into a folder if it still has children.
            If CheckOrder.MarkedForRemoval Then
                With QueOrder
                    .GroupPartiallyProcessed = True
                    .MarkIsDirty()
                    .ConvertToFolderIfHasChildren()
                End With
                Return
            Else
                ' An expired child does not trigger a send. Its expiry is copied to the parent so
                ' callers can act on it, and no partial-processing flags are set.
                If CheckOrder.UseExpires AndAlso CheckOrder.IsExpired(Master.GetCurrentTime) Then
                    QueOrder.UseExpires = CheckOrder.UseExpires
                    QueOrder.Expires = CheckOrder.Expires
                Else
                    'Clear permissions for entry
                    If CheckOrder.IsEnteringTrade AndAlso Not QueOrder.HasPermission Then
                        ' An entering child needs permission on the parent. When the check still
                        ' leaves the parent without permission, the method returns before anything
                        ' is copied or queued.
                        PermissionCheck(QueOrder, CheckOrder)
                        If Not QueOrder.HasPermission Then
                            'Parent of the OCO is not allowed, because entering trade is not allowed
                            Return
                        Else
                            ' Permissions are cleared on both orders after a successful check, so
                            ' the same check is not repeated for this pair.
                            CheckOrder.ClearPermissions()
                            QueOrder.ClearPermissions()
                        End If
                    End If

                    'Align stuff which might be different.  NOte that price / action etc should be exact!
                    QueOrder.SyncSiblingOrdersToEntryOrder(CheckOrder)
                    ' Copies the child's pending, rejected and cancelled behaviors onto the
                    ' parent, which CanProcessNextQueOrderResponse and later responses then read
                    ' from the parent.
                    ReAlignRootChildBehaviors(QueOrder, CheckOrder)
                    Dim childOrderCopy As Order = Nothing
                    ' A new client id is issued on the parent and copied to the child before the
                    ' copy is taken, so the outgoing order carries the parent's fresh id.
                    QueOrder.ReIssueClientID()
                    CheckOrder.clientOrderId = QueOrder.clientOrderId
                    ' Leg conditions, session and custom trigger data are dropped before copying,
                    ' so the working order goes out without them.
                    CheckOrder.DropLegConditions()
                    CheckOrder.DropSession()
                    CheckOrder.DropCustomTriggerInfo()

                    ' The copy becomes the order that is sent. The original child is packaged into
                    ' a folder under the parent, which keeps its descendants for later steps.
                    childOrderCopy = CType(CheckOrder.Copy, Order)
                    QueOrder.Orders.Add(CheckOrder.PackageChildOrdersIntoOrderFolder)

                    ' Practice accounts get a local order id right away and are recorded as an
                    ' associated order number, except for linked-with-condition orders, which are
                    ' never sent as working orders.
                    If childOrderCopy.IsPracticeAccount Then

                        childOrderCopy.orderId = GetNextPracticeOrderID() 'Yes, this one we do take here.

                        If childOrderCopy.priceType <> Abstracts.Order.EnumPriceType.Linked_Order_With_Condition Then
                            QueOrder.AddAssociatedOrderNumber(childOrderCopy.orderId, childOrderCopy)
                        End If
                        QueOrder.IgnoreAssociatedOrderNumber = False
                        childOrderCopy.groupOrderId = QueOrder.groupOrderId
                        QueOrder.Message = "Associated Order : " & childOrderCopy.orderId
                    End If

                    ' The copy is reduced to a single working order without children and is
                    ' converted to market or stop where its type requires it.
                    With childOrderCopy
                        .Orders.Clear()
                        .AccountName = QueOrder.AccountName
                        .orderStatus = OrderBase.EnumOrderStatus.Working

                        .Message = "ONE_TRIGGERS_OCO PRIMARY"
                        .ConvertToMarketOrderIfIsNotLimitType()
                        .ConcertToStopIfSendStoptoBrokerType()
                    End With

                    ' An exiting order that is not limit priced sets the parent to ignore the
                    ' associated order number.
                    If childOrderCopy.IsExitingTrade() AndAlso Not childOrderCopy.IsLimitPriceType() Then
                        QueOrder.IgnoreAssociatedOrderNumber = True
                    End If

                    CheckOrder.MarkForRemoval() 'This is because the CheckOrder is one of the possible folders which may have the next working order.

                    ' Linked-with-condition orders are kept out of the history, because they only
                    ' unlock their children and are never worked.
                    If childOrderCopy.priceType <> Abstracts.Order.EnumPriceType.Linked_Order_With_Condition Then
                        QueOrder.AddOrderHistory(childOrderCopy)
                    End If

                    ' With no specialized command, the child's pending behavior sets the parent
                    ' status: Transactional gives NotSet and KeepPending gives Pending. Any other
                    ' behavior leaves the status unchanged.
                    If childOrderCopy.Specialized_Order_Command Is Nothing Then
                        Select Case childOrderCopy.PendingOrderBehavior
                            Case Abstracts.OrderBase.EnumPendingOrderBehavior.Transactional
                                QueOrder.LastAssociatedOrderStatus = Abstracts.OrderBase.EnumOrderStatus.NotSet
                            Case Abstracts.OrderBase.EnumPendingOrderBehavior.KeepPending
                                QueOrder.LastAssociatedOrderStatus = Abstracts.OrderBase.EnumOrderStatus.Pending
                        End Select
                        ' A linked-with-condition order is never queued. Its folder children are
                        ' unpacked straight away so the next pass can process them.
                        If childOrderCopy.priceType = Abstracts.Order.EnumPriceType.Linked_Order_With_Condition Then
                            QueOrder.LastAssociatedOrderStatus = Abstracts.OrderBase.EnumOrderStatus.NotSet
                            QueOrder.UnpackInnerFolderOrders()
                        Else
                            AddToQue(childOrderCopy)
                        End If
                    Else
                        ' A specialized command replaces sending: the copy is never queued, and
                        ' only its cancel or position command is carried out.
                        Select Case childOrderCopy.Specialized_Order_Command.Type
                            Case StrategyUtilityOutputItem.EnumStrategyUtilityOutputItemType.OrderCancelCommand
                                Dim cancelCommand = CType(childOrderCopy.Specialized_Order_Command, StrategyUtilityOrderCancelCommands)
                                ' When the cancel command's root order cannot be found in the
                                ' account, the command has no effect.
                                Dim rootOrder = GetRootOrder(cancelCommand.RootOrderGUID, childOrderCopy.accountID)
                                If rootOrder Is Nothing Then
                                    '--- DO nothing----
                                Else
                                    ' Each listed order id is resolved through the root's history,
                                    ' and ids with no history entry are skipped.
                                    For Each orderId As String In cancelCommand.ListOfOrderIDsToCancel
                                        Dim HistoricalOrder As Abstracts.OrderHistoryReference = rootOrder.GetHistoricalOrderByOrderID(orderId)
                                        If Not HistoricalOrder Is Nothing Then
                                            ' KeepThenCancel switches the historical order to keep
                                            ' pending once it is cancelled.
                                            If cancelCommand.CancelOrderAction = StrategyUtilityOrderCancelCommands.enumSpecializedCancelOrderAction.KeepThenCancel Then
                                                HistoricalOrder.CancelledOrderBehavior = Abstracts.OrderBase.EnumCancelledOrderBehavior.KeepPending
                                            End If
                                            'Add to the Que, to be canceled
                                            If HistoricalOrder.orderStatus = Abstracts.OrderBase.EnumOrderStatus.Working Then
                                                ' A working order is cancelled through the queue
                                                ' pool; an order in any other status is cancelled
                                                ' through the order list pool.
                                                CancelOrder(HistoricalOrder, Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Order_Que) 'We need to update that order in the Que to cancel that order.
                                            Else
                                                CancelOrder(HistoricalOrder, Data.DataContainers.DataPoolManager.EnumServicesSubTypes.OrderList)  'cancels the order in the orderlist.
                                            End If
                                        End If
                                    Next

                                    ' The root is cancelled only for CancelOnly, and only when it
                                    ' can be cancelled. Under Cancel_then_flatten_if_filled, a
                                    ' root with filled orders is also kept: for example
                                    ' CancelOnly, that condition and one filled child give False.
                                    Dim shouldCancel As Boolean = ((cancelCommand.CancelOrderAction = StrategyUtilityOrderCancelCommands.enumSpecializedCancelOrderAction.CancelOnly) AndAlso
                                                      (rootOrder.CanCancel) AndAlso
                                                      ((cancelCommand.SpecialCancelOrderConditions <> StrategyUtilityOrderCancelCommands.enumSpecializedCancelOrderActionConditions.Cancel_then_flatten_if_filled) OrElse
                                                            Not rootOrder.HasFilledOrders))
                                    If shouldCancel Then
                                        CancelOrder(rootOrder, Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Order_Que)
                                    End If
                                End If

                            Case StrategyUtilityOutputItem.EnumStrategyUtilityOutputItemType.OrderCommand
                                Dim updateCommand = CType(childOrderCopy.Specialized_Order_Command, StrategyUtilityOrderCommands)
                                Dim c = updateCommand.Order_Command
                                ' Positions are first narrowed to the parent's symbol, so even
                                ' Flatten_All only zeroes positions in that symbol.
                                Dim accountPositions = Master.DataManager.PoolOfAccountPositions(childOrderCopy.accountID).Items.
                                                       Where(Function(p As AccountPosition) p.symbol = QueOrder.symbol).ToList
                                Select Case c
                                    Case StrategyUtilityOrderCommands.enumSpecializedOrderAction.Flatten_All
                                        If accountPositions IsNot Nothing AndAlso accountPositions.Any Then
                                            accountPositions.ForEach(AddressOf SetPositionToZero)
                                        End If
                                    ' Flatten_Symbol narrows further to the command's symbol, so
                                    ' only positions whose symbol matches both the parent and the
                                    ' command are zeroed.
                                    Case StrategyUtilityOrderCommands.enumSpecializedOrderAction.Flatten_Symbol
                                        If accountPositions IsNot Nothing AndAlso accountPositions.Any Then
                                            accountPositions.Where(Function(p As AccountPosition) p.symbol = updateCommand.Symbol).ToList().ForEach(AddressOf SetPositionToZero)
                                        End If
                                    ' Winners are positions with a Gain above zero and losers are
                                    ' those below zero; a position with zero gain is left
                                    ' untouched by both.
                                    Case StrategyUtilityOrderCommands.enumSpecializedOrderAction.Flatten_Winners
                                        If accountPositions IsNot Nothing AndAlso accountPositions.Any Then
                                            accountPositions.Where(Function(p As AccountPosition) p IsNot Nothing AndAlso p.Gain > 0).ToList().ForEach(AddressOf SetPositionToZero)
                                        End If

                                    Case StrategyUtilityOrderCommands.enumSpecializedOrderAction.Flatten_Losers
                                        If accountPositions IsNot Nothing AndAlso accountPositions.Any Then
                                            accountPositions.Where(Function(p As AccountPosition) p IsNot Nothing AndAlso p.Gain < 0).ToList().ForEach(AddressOf SetPositionToZero)
                                        End If
                                    Case StrategyUtilityOrderCommands.enumSpecializedOrderAction.NotDefined

                                End Select
                        End Select
                        ' After a command runs, the parent's folder children are unpacked, so the
                        ' legs that follow the command become candidates.
                        QueOrder.UnpackInnerFolderOrders()
                    End If

                    ' Every path that reaches this point marks the parent as partially processed
                    ' and dirty, and turns it into a folder if it still has children.
                    With QueOrder
                        .GroupPartiallyProcessed = True
                        .MarkIsDirty()
                        .ConvertToFolderIfHasChildren()
                    End With

                End If
            End If
        End Sub

#End Region

#Region "ReAlignRootChildBehaviors"

        ''' <summary>
        ''' Copies the child's three behaviors onto the root, so decisions that read the root, such
        ''' as the Transactional check in CanProcessNextQueOrderResponse, follow the leg being
        ''' worked.
        ''' </summary>
        Public Shared Sub ReAlignRootChildBehaviors(RootOrder As Order, Child As Order)
            RootOrder.PendingOrderBehavior = Child.PendingOrderBehavior
            RootOrder.RejectedOrderBehavior = Child.RejectedOrderBehavior
            RootOrder.CancelledOrderBehavior = Child.CancelledOrderBehavior
        End Sub

#End Region

#Region "CanProcess"

        'Cases where we can process deeper orders
        Private Function CanProcessQueOrder(QueOrder As Order) As Boolean
            ' A child is processable only when it exists, is not a folder and is not marked for
            ' removal; folders hold later legs and are skipped until they are unpacked.
            Return (QueOrder IsNot Nothing) AndAlso (Not QueOrder.IsFolder) AndAlso (Not QueOrder.MarkedForRemoval)
        End Function


        'True if this order is being currently worked on. (it has orders returning to it)
        Private Function IsActivelyWorking(QueOrder As Order) As Boolean
            ' True when at least one direct child passes CanProcessQueOrder.
            Return QueOrder.Orders.Any(Function(p) CanProcessQueOrder(p))
        End Function


#End Region

#Region "ProcessQueContingentOrderToMT4"

        'Processes an incoming contingent order response with que children.
        Private Function ProcessQueContingentOrderToMT4(QueOrder As Order) As Boolean
            Dim listOfclordids As List(Of Order)
            ' Assigning Nothing to a Boolean gives False, so the result stays False unless some
            ' child passes CanProcessNextQueOrderResponse.
            Dim AssociatingNextOrderSucceeded As Boolean = Nothing

            ' Only live, non-folder children are candidates; with none, the method returns False
            ' without touching the parent.
            Dim hL As List(Of Order) = QueOrder.Orders.Where(Function(p) Not p.IsFolder AndAlso Not p.MarkedForRemoval).ToList
            If Not hL.Any Then
                Return False
            End If
            listOfclordids = hL


            ' Entering legs take priority: if any candidate enters a trade, only entering legs are
            ' kept, and otherwise only exiting legs. A candidate that is neither is dropped.
            If listOfclordids.Any(Function(p) p IsNot Nothing AndAlso p.IsEnteringTrade) Then
                listOfclordids = listOfclordids.Where(Function(p) p.IsEnteringTrade).ToList
            Else
                listOfclordids = listOfclordids.Where(Function(p) p.IsExitingTrade).ToList
            End If

            'Determine if there is a next order
            'Get the next one to process
            Dim nextOrder = listOfclordids.OrderBy(
                Function(p) (CInt(If(p.IsEnteringTrade, 1, 2)) + CInt(If(p.IsContingentParallel, 1, 0)))).ToList

            ' The sort key is 1 for entering or 2 for exiting, plus 1 for contingent parallel.
            ' After the filter above, this puts non-parallel legs first, for example entering keys
            ' 1 and 2, and OrderBy keeps ties in their original order.
            For Each checkOrder In nextOrder
                If CanProcessNextQueOrderResponse(QueOrder, checkOrder) Then
                    AssociatingNextOrderSucceeded = True
                    ' Linked legs with a parent and a relative leg type are priced from a filled
                    ' relative order already in the history. Contingent-parallel legs directly
                    ' under the root, and legs that already ignore the association, skip this
                    ' pricing step.
                    If Not checkOrder.IgnoreAssociatedOrderNumber AndAlso (checkOrder.IsLinked AndAlso checkOrder.HasParent AndAlso QueOrder.OrderHistoryAnyExist AndAlso Not (checkOrder.IsContingentParallel AndAlso checkOrder.ParentIsRoot) AndAlso (checkOrder.RelativePriceLegType <> OrderBase.EnumRelativePriceLegType.NotSet)) Then

                        ' The relative order must be completely filled with a positive executed
                        ' price, and both original leg prices must be positive.
                        Dim ExistingHistoricalChildOrder = QueOrder.GetRelativeOrder(checkOrder)
                        If ExistingHistoricalChildOrder IsNot Nothing AndAlso ExistingHistoricalChildOrder.executedPrice > 0 AndAlso ExistingHistoricalChildOrder.IsCompletelyFilled AndAlso
                           checkOrder.OriginalLegPrice > 0 AndAlso ExistingHistoricalChildOrder.OriginalLegPrice > 0 Then
                            ' The offset keeps the original spread between legs. For example, leg
                            ' prices 105 and 100 give 5, and ApplyLinkOffset then receives the
                            ' executed price, say 101, together with 5.
                            Dim ExistingOcoOriginalPriceDifference = checkOrder.OriginalLegPrice - ExistingHistoricalChildOrder.OriginalLegPrice
                            checkOrder.ApplyLinkOffset(ExistingHistoricalChildOrder.executedPrice, ExistingOcoOriginalPriceDifference)
                            checkOrder.IgnoreAssociatedOrderNumber = True
                        Else
                            ' Without a usable filled relative order the leg waits. Its
                            ' association flag is still False, so the check below skips it.
                            AssociatingNextOrderSucceeded = False
                        End If
                    End If

                    ' The returned flag reflects the last child that passed
                    ' CanProcessNextQueOrderResponse, because it is set to True again for each
                    ' such child.
                    If checkOrder.IgnoreAssociatedOrderNumber Or AssociatingNextOrderSucceeded Then
                        checkOrder.IgnoreAssociatedOrderNumber = True
                        ' An expired leg copies its expiry to the parent, marks the parent for
                        ' removal and ends the loop, so later legs are not tried.
                        If checkOrder.IsExpired(Master.GetCurrentTime) Then
                            QueOrder.UseExpires = checkOrder.UseExpires
                            QueOrder.Expires = checkOrder.Expires
                            QueOrder.MarkForRemoval()
                            Exit For
                        End If

                        ' A leg is transformed and sent only when its price condition is met;
                        ' otherwise it stays in place for a later response.
                        If PriceMeetsCondition(checkOrder) Then
                            TransformOrderToGroupAndConvertToPartialor(QueOrder, checkOrder)
                        End If
                    End If
                End If
            Next

            ' Removes the legs that the transform marked as consumed.
            QueOrder.RemoveAllMarkedForRemoval()
            Return AssociatingNextOrderSucceeded
        End Function

#End Region

#Region "CanProcessNextQueOrderResponse"

        'The OCO should be allowed to send if it is working, and is a contingent parallel order, otherwise
        'the OCO should've been sent, and is in the process of working.
        Private Function CanProcessNextQueOrderResponse(QueOrder As Order, CheckOrder As Order) As Boolean
            ' Returning Nothing from a Boolean function gives False, so a missing order or one
            ' marked for removal is never processed.
            If (QueOrder Is Nothing) OrElse (QueOrder IsNot Nothing AndAlso QueOrder.MarkedForRemoval) OrElse (CheckOrder Is Nothing) OrElse CheckOrder.MarkedForRemoval Then
                Return Nothing
            Else
                ' Contingent-parallel legs are always allowed. Other legs require the parent to be
                ' out of Pending or to be Transactional; for example a Pending parent under
                ' KeepPending returns False.
                If CheckOrder.IsContingentParallel Then
                    Return True
                Else
                    Return (QueOrder.orderStatus <> Abstracts.OrderBase.EnumOrderStatus.Pending) OrElse (QueOrder.PendingOrderBehavior = Abstracts.OrderBase.EnumPendingOrderBehavior.Transactional)
                End If
            End If
        End Function

#End Region

#End Region

#Region "GetOrderListItem"

        Public Function GetOrderListItem(accountID As String, OrderID As String) As List(Of OrderList)
            Try
                ' Returns the account's order-list entries with the given order id; an exception
                ' during lookup or casting gives an empty list.
                Dim OrderList As List(Of OrderList) = Master.DataManager.PoolOfOrderList(accountID).Items.Where(Function(p As BaseAbstract) CType(p, OrderList).orderId = OrderID).Cast(Of OrderList).ToList
                Return OrderList
            Catch ex As Exception
                Return New List(Of OrderList)
            End Try
        End Function

#End Region

#Region "GetOrderList"

        Public Function GetOrderList(accountID As String) As List(Of OrderList)
            Try
                ' Returns every order-list entry of the account whose accountID matches; an
                ' exception during lookup or casting gives an empty list.
                Dim OrderList As List(Of OrderList) = Master.DataManager.PoolOfOrderList(accountID).Items.Where(Function(p As BaseAbstract) CType(p, OrderList).accountID = accountID).Cast(Of OrderList).ToList
                Return OrderList
            Catch ex As Exception
                Return New List(Of OrderList)
            End Try
        End Function

#End Region


#End Region

#End Region


    End Class

#End Region

#End Region

End Namespace
