' Finds orders related to an order or order proxy (root, parent, relative and historical entries),
' drives the per-order permission handshake, resolves a symbol through a selector add-in, and
' computes quantity imbalances between two order lists. Every lookup goes through the per-account
' order queue pools held by Master.DataManager, matching items by GUID strings. A permission
' request starts in PermissionCheck, which sets the order to Pending and sends a request through
' PermissionRequestCheck. A later GrantDeny call, or PermissionTimedOutCheck once the wait
' expires, settles the request. A denial or timeout removes an ordinary order but hands a robot
' order to its robot's configured action.
Imports System.Data.SqlServerCe
Imports System.Reflection.Assembly
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports garleDor.Abstracts
Imports garleDor.Abstracts.CommonShared
Imports garleDor.Addin
Imports garleDor.Data.DataContainers
Imports garleDor.Data.PositionsDBManager
Imports garleDor.Interfaces

Namespace Core
Partial Public NotInheritable Class OrderApplication
    Inherits BaseApplication
    Implements IAddInOrderApplicationInterface

    ''' <summary>
    ''' Produces one imbalance record for each entering order that has an exiting counterpart with
    ''' the same symbol root, expiration and strike. Entering orders without such a counterpart are
    ''' left out of the result.
    ''' </summary>
    Public Function GetDistinctOrderImbalance(Entering As List(Of OrderList), Exiting As List(Of OrderList)) As List(Of OrderList) Implements IAddInOrderApplicationInterface.GetDistinctOrderImbalance
        ' An empty Exiting list returns the caller's Entering list itself, not new imbalance
        ' records. An empty Entering list returns a new empty list.
        If Exiting.Count = 0 Then
            Return Entering
        ElseIf Entering.Count = 0 Then
            Return (New List(Of OrderList))
        End If
        Dim results As List(Of OrderList) = New List(Of OrderList)
        Dim entering_dict As Dictionary(Of String, OrderList) = Me.ToDictionary(Entering)
        Dim exiting_dict As Dictionary(Of String, OrderList) = Me.ToDictionary(Exiting)
        entering_dict.ToList().ForEach(Sub(e)
                                           Dim orderByKey As OrderList
                                           ' Only the first exiting entry that matches is used.
                                           ' Several entering entries can match the same exiting
                                           ' entry, and each one subtracts that entry's quantity.
                                           Dim aKeyExist As KeyValuePair(Of String, OrderList) = (From a As KeyValuePair(Of String, OrderList) In exiting_dict Where StringEquals(a.Value.symbol_root, e.Value.symbol_root) AndAlso StringEquals(a.Value.ExpirationDate, e.Value.ExpirationDate) AndAlso StringEquals(a.Value.StrikePrice, e.Value.StrikePrice) Select a Take 1).FirstOrDefault()
                                           ' FirstOrDefault yields a default KeyValuePair (Nothing
                                           ' key and value) when there is no match, so comparing
                                           ' against a fresh default pair detects "not found".
                                           If (Not aKeyExist.Equals(New KeyValuePair(Of String, OrderList))) Then
                                               Dim list As List(Of OrderList) = results
                                               orderByKey = exiting_dict(aKeyExist.Key)
                                               ' Qty is the entering quantity minus the exiting
                                               ' quantity (entering 10, exiting 4 gives 6; entering
                                               ' 4, exiting 10 gives -6). Side follows the entering
                                               ' order's IsLongSide.
                                               list.Add(New OrderList With {
                                                               .symbol = e.Value.symbol,
                                                               .StrikePrice = e.Value.StrikePrice,
                                                               .ExpirationDate = e.Value.ExpirationDate,
                                                               .Side = If(e.Value.IsLongSide, OrderBaseSupersub.EnumSide.Buy, OrderBaseSupersub.EnumSide.Sell),
                                                               .Qty = (e.Value.Qty - orderByKey.Qty),
                                                               .Notes = "Imbalance between selected orders"
                                                           })
                                           End If
                                       End Sub)
        Return results
    End Function

    Public Sub NotifyOptionConfigurationSaved(t As OptionConfiguration) Implements IAddInOrderApplicationInterface.NotifyOptionConfigurationSaved
        RaiseEvent OnOptionConfigurationSaved(t)
    End Sub

    Private Sub SetOrderComplete(A As Abstracts.Order)
        A.orderStatus = OrderBase.EnumOrderStatus.Complete
    End Sub

#Region "Find Parent order "

    ''' <summary>
    ''' For a folder, each history reference is cancelled first, and a robot order is also cancelled
    ''' at the robot application. The order then requests cancellation and is marked for removal.
    ''' </summary>
    Private Sub CancelOrder(A As Abstracts.Order)
        If A.IsFolder Then
            A.OrderHistory.ForEach(Sub(a1 As OrderHistoryReference)
                                       a1.CancelOrderHistory()
                                   End Sub)
        End If
        If A.IsRobotOrder Then
            Master.Applications.Robot.CancelRobotOrder(A)
        End If
        With A
            .RequestCancel()
            .MarkForRemoval()
        End With
    End Sub

    ''' <summary>
    ''' Collects the OrderGUIDs of history entries whose CancelReplaceID is A's GUID, scanning every
    ''' queue item that shares A's GUID. Each queue item with one of those GUIDs then has its child
    ''' orders cleared and is marked for removal.
    ''' </summary>
    Private Sub RemoveReplacedOrders(A As Abstracts.OrderBase)
        Dim replacedGUIDs As List(Of String) = New List(Of String)
        Dim items As GSObservableCollection = Master.DataManager.PoolOfOrderQue(A.accountID).Items
        items.Where(Function(a1 As BaseAbstract) StringEquals(a1.ItemGUID, A.ItemGUID)).ToList().ForEach(Sub(a1 As BaseAbstract)
                                                                                                             For Each B As OrderHistoryReference In DirectCast(a1, Order).OrderHistory
                                                                                                                 If StringEquals(B.CancelReplaceID, A.ItemGUID) Then
                                                                                                                     replacedGUIDs.Add(B.OrderGUID)
                                                                                                                 End If
                                                                                                             Next
                                                                                                         End Sub)
        If replacedGUIDs.Any() Then
            Dim orders As List(Of BaseAbstract) = items.Where(Function(a2 As BaseAbstract) replacedGUIDs.Contains(a2.ItemGUID)).ToList()
            ' The lambda takes Order while the list holds BaseAbstract, so each element is
            ' converted at run time.
            orders.ForEach(Sub(o As Order)
                               o.Orders.Clear()
                               o.MarkForRemoval()
                           End Sub)
        End If
    End Sub

    Private Sub CheckCancelReplace(A As Abstracts.OrderBase)
    End Sub

    ''' <summary>
    ''' For a folder root, the historical order with the proxy's OrderGUID is returned. A non-folder
    ''' root is returned as is. Any exception yields Nothing.
    ''' </summary>
    Public Function GetOrderFromOrderHistory(e As OrderProxy) As Order Implements IAddInOrderApplicationInterface.GetOrderFromOrderHistory
        If e.HasOrderInfo Then
            Try
                Dim order As Order = Me.GetAssociatedRootOrder(e)
                If order IsNot Nothing Then
                    If order.IsFolder Then
                        order = order.GetHistoricalOrderByOrderGUID(e.OrderGUID)
                    End If
                End If
                ' Fallback when no root is found or the folder holds no such history entry: the
                ' account queue is searched directly for the OrderGUID.
                If order Is Nothing Then
                    order = Master.DataManager.PoolOfOrderQue(e.AssociatedOrder.accountID).Items.FirstOrDefault(Function(s) CommonShared.ItemGUIDEquals(s, e.OrderGUID))
                End If
                Return order
            Catch ex As Exception
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Same resolution as GetOrderFromOrderHistory, but keyed on the relative order: the folder's
    ''' GetRelativeOrder, then a queue search by RelativeGUID.
    ''' </summary>
    Public Function GetAssociatedRelativeOrder(e As OrderProxy) As Order Implements IAddInOrderApplicationInterface.GetAssociatedRelativeOrder
        If e.HasOrderInfo Then
            Try
                Dim order As Order = Me.GetAssociatedRootOrder(e)
                If order IsNot Nothing Then
                    If order.IsFolder Then
                        order = order.GetRelativeOrder(e)
                    End If
                End If
                If order Is Nothing Then
                    order = Master.DataManager.PoolOfOrderQue(e.AssociatedOrder.accountID).Items.FirstOrDefault(Function(s) CommonShared.ItemGUIDEquals(s, e.RelativeGUID))
                End If
                Return order
            Catch ex As Exception
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Get the parent order, NOTE: Use GetRootOrder() to get the parents Supersub order
    ''' </summary>
    ''' <param name="e"></param>
    ''' <returns></returns>
    Public Function GetAssociatedParentOrder(e As OrderProxy) As Order Implements IAddInOrderApplicationInterface.GetAssociatedParentOrder
        Dim order As Order

        ' The proxy check and exception handling happen inside GetAssociatedRootOrder, so a proxy
        ' without order info also ends here with Nothing.
        order = Me.GetAssociatedRootOrder(e)
        If order Is Nothing Then
            Return Nothing
        End If

        '4/13/2013 NOTE: If rootorder is a folder, the associated parentguid will always refernece a folders historical order
        Return order.GetHistoricalOrderByOrderGUID(e.ParentGUID)
    End Function
    ''' <summary>
    ''' Gets root order even if the root order is the child of another folder, NOTE: GetParentOrder returns the direct parent for respect allocation as root order is contained in a folder
    ''' </summary>
    ''' <param name="e"></param>
    ''' <returns></returns>
    Public Function GetAssociatedRootOrder(e As OrderProxy) As Order Implements IAddInOrderApplicationInterface.GetAssociatedRootOrder
        ' Returns Nothing when the proxy has no order info or when any step throws.
        If e.HasOrderInfo Then
            Try
                ' Takes the first queue item whose RootOrderGUID or own ItemGUID equals the
                ' proxy's RootOrderGUID, whichever comes first in the collection.
                Dim order As Order = Master.DataManager.PoolOfOrderQue(e.AssociatedOrder.accountID).Items.FirstOrDefault(Function(o) CommonShared.RootOrderGUIDEquals(o, e.RootOrderGUID) OrElse CommonShared.ItemGUIDEquals(o, e.RootOrderGUID))

                ' In VB a string equals Nothing when it is empty, so an empty ParentGUID also
                ' skips this fallback.
                If order Is Nothing AndAlso e.ParentGUID <> Nothing Then
                    Dim p As Dictionary(Of String, DataPool) = Master.DataManager(DataPoolManager.EnumServicesSubTypes.Order_Que)
                    ' The fallback scans the order queues of every account, not only the proxy's,
                    ' and returns the first item whose GUID is the ParentGUID.
                    For Each k In p.Values
                        For Each Z As BaseAbstract In k.Items
                            If CommonShared.StringEquals(Z.ItemGUID, e.ParentGUID) Then
                                Return Z
                            End If
                        Next
                    Next
                End If
                Return order
            Catch ex As Exception
            End Try
        End If
        Return Nothing
    End Function

#End Region

#Region "Application Objects"

    ''' <summary>
    ''' Returns a status whose Errors list records the first failure. On success, the order's Quote
    ''' is replaced by a selected symbol and the selector is dropped.
    ''' </summary>
    Private Function SymbolSelector(A As Abstracts.Order) As MarketConditionStatus
        Dim status As MarketConditionStatus = New MarketConditionStatus()
        Dim symbols As List(Of String) = New List(Of String)()
        With A.SymbolSelector
            ' The add-in and its input are late-bound Objects, so CopyFrom, GetData and the
            ' Supports* members are resolved at run time, and a missing member throws.
            Dim inputInstance As Object = Abstracts.SuperSubBaseAbstract.CreateObjectInstance(.Input.MappedAssemblyReferenceDLL, .Input.MappedAssemblyReferenceTypeName)
            Dim addin As Object = Master.Applications.Strategy.LoadAddin(.Addin)
            ' A missing add-in is reported with the same message as a failed avoidance lookup.
            If addin Is Nothing Then
                status.Errors.Add("Collection is use")
                Return status
            End If
            Try
                inputInstance.CopyFrom(.Input)
                inputInstance.garleDor = Master.Applications.Strategy.garleDorAddInConnection
                symbols = addin.GetData(inputInstance).Data
            Catch ex As Exception
                status.Errors.Add(ex.Message)
                Return status
            End Try

            Dim avoidSymbols As List(Of String) = New List(Of String)
            Try
                ' Each avoidance source needs both add-in support and its own flag. This one
                ' collects the symbol of other queue orders that share A's symbol, excluding A
                ' itself.
                If addin.SupportsSymbolAvoidance AndAlso .AvoidOrdersInQueueWithSameSymbol Then
                    avoidSymbols.AddRange(Master.DataManager.PoolOfOrderQue(A.accountID).Items.Where(Function(a1 As BaseAbstract) Not StringEquals(a1.ItemGUID, A.ItemGUID) AndAlso StringEquals(A.symbol, DirectCast(a1, Order).symbol)).Select(Function(u As Order) u.symbol).Distinct().ToList())
                End If
            Catch ex As Exception
                status.Errors.Add("Collection is use")
                Return status
            End Try
            Try
                ' Adds the symbols of every open position in A's account.
                If addin.SupportsSymbolAvoidance AndAlso .AvoidOrderPositionsWithSameSymbol Then
                    avoidSymbols.AddRange(Master.DataManager.PoolOfAccountPositions(A.accountID).Items.Where(Function(t As AccountPosition) t IsNot Nothing).Select(Function(u As AccountPosition) u.symbol).Distinct().ToList())
                End If
            Catch ex As Exception
                status.Errors.Add("Collection is use")
                Return status
            End Try
            Try
                ' Adds the symbols of every pending order in A's account.
                If addin.SupportsSymbolAvoidance AndAlso .AvoidOrderPendingWithSameSymbol Then
                    avoidSymbols.AddRange(Master.DataManager.PoolOfOrderList(A.accountID).Items.Where(Function(a1 As BaseAbstract) DirectCast(a1, OrderList) IsNot Nothing).Select(Function(u As OrderList) u.symbol).Distinct().ToList())
                End If
            Catch ex As Exception
                status.Errors.Add("Collection is use")
                Return status
            End Try
            ' Matching ignores case because both sides are uppercased, and Except also removes
            ' duplicates. For example, {"abc","XYZ"} minus {"ABC"} leaves {"XYZ"}, and the
            ' surviving symbols stay uppercased.
            Dim list As List(Of String) = symbols.Select(Function(j As String) j.ToUpper()).Except(avoidSymbols.Select(Function(j As String) j.ToUpper())).ToList()

            ' An empty list after exclusion is an error, and the order's Quote is left untouched.
            If list IsNot Nothing AndAlso list.Count > 0 Then
                If addin.SupportsFinalFilter Then
                    ' A filter value other than Last, First or Random leaves the Quote unchanged,
                    ' but the sync and drop steps below still run.
                    Select Case .Filter
                        Case SymbolSelectorInput.EnumFinalSymbolSelectionFilterType.Last
                            A.Quote = New Quote(list.Last())
                        Case SymbolSelectorInput.EnumFinalSymbolSelectionFilterType.First
                            A.Quote = New Quote(list.First())
                        Case SymbolSelectorInput.EnumFinalSymbolSelectionFilterType.Random
                            A.Quote = New Quote(list(New Random().Next(list.Count)))
                    End Select
                Else
                    A.Quote = New Quote(list.First())
                End If
                ' The order's symbol and its quote-type actions are synced from the new Quote
                ' before the selector is removed, so the selection is not repeated.
                A.SyncOrderSymbol()
                A.SyncOrderActionsPerQuoteType()
                A.DropSymbolsSelector()
            Else
                status.Errors.Add("No symbols available to select")
            End If
        End With
        Return status
    End Function

#End Region

#Region "Permissions"

    ''' <summary>
    ''' Notifies the permissions application of the timeout and then denies the root order, or A
    ''' itself when it has no root.
    ''' </summary>
    Private Sub PermissionTimedOutCheck(A As Abstracts.Order)
        A.AlertSourceID = A.RootOrderGUID
        Master.Applications.Permissions.TimedOut(A)
        GrantDeny(If(GetRootOrder(A), A), Security.PermissionRequest.EnumPermissionState.TimedOut)
    End Sub

    ''' <summary>
    ''' AlertSourceID carries the root order's GUID, which GrantDeny later uses to find the queue
    ''' item by ItemGUID.
    ''' </summary>
    Private Sub PermissionRequestCheck(A As Abstracts.Order)
        A.AlertSourceID = A.RootOrderGUID
        Master.Applications.Permissions.RequestPermission(A, A.accountID)
    End Sub

#End Region

#Region "Permission"

    Public Sub GrantDeny(d As Security.PermissionRequest, Granted As Boolean) Implements IAddInOrderApplicationInterface.GrantDeny
        ' The request's AlertSourceID is its order's GUID (PermissionRequestCheck); if no order
        ' is found the grant or denial is ignored.
        Dim order As Order = Master.DataManager.PoolOfOrderQue(d.AccountID).Items.FirstOrDefault(Function(d1) d1.ItemGUID = d.AlertSourceID)
        ' Maps the Boolean reply to the Granted or Denied state.
        GrantDeny(order, If(Granted, Security.PermissionRequest.EnumPermissionState.Granted, Security.PermissionRequest.EnumPermissionState.Denied))
    End Sub

    ''' <summary>
    ''' A Nothing order is ignored. The None, Required and Pending states are not acted on here.
    ''' </summary>
    Public Sub GrantDeny(o As Abstracts.Order, e As Security.PermissionRequest.EnumPermissionState)
        If o Is Nothing Then
            Return
        End If
        Select Case e
            Case Security.PermissionRequest.EnumPermissionState.Granted
                o.PermissionState = Security.PermissionRequest.EnumPermissionState.Granted
            ' A timeout is stored as Denied, so a later check cannot tell the two apart from
            ' PermissionState alone.
            Case Security.PermissionRequest.EnumPermissionState.Denied, Security.PermissionRequest.EnumPermissionState.TimedOut
                o.PermissionState = Security.PermissionRequest.EnumPermissionState.Denied
                ' Ordinary orders are removed on denial. Robot orders stay, and their robot
                ' decides what happens next.
                If (Not o.IsRobotOrder) Then
                    o.MarkForRemoval()
                Else
                    ' A timeout runs the robot's pending-timeout action and a denial runs its
                    ' denied action. If no robot is found, nothing further happens.
                    Dim r As Robot = Master.Applications.Robot.FindRobot(o.RobotGUID)
                    If (r IsNot Nothing) Then
                        r.ProcessAction(If(e = Security.PermissionRequest.EnumPermissionState.TimedOut, r.SettingsLocal.Permission_Pending_TimeOut_Action, r.SettingsLocal.Permission_Denied_Action))
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' A holds the permission settings and state, and B is the order the request or timeout is
    ''' raised for. A PermissionRequestType of zero means no permission is needed.
    ''' </summary>
    Private Sub PermissionCheck(A As Abstracts.Order, B As Abstracts.Order)
        If A.PermissionRequestType <> 0 Then
            Select Case A.PermissionState
                ' The first check copies A's title, request type and timeout minutes onto B, moves
                ' A to Pending and sends the request for B.
                Case Security.PermissionRequest.EnumPermissionState.None, Security.PermissionRequest.EnumPermissionState.Required
                    A.TimeStamp()
                    A.AlertSourceID = A.ItemGUID
                    With B
                        .AlertTitle = A.AlertTitle
                        .PermissionRequestType = A.PermissionRequestType
                        .Permission_Pending_TimeOut_In_Minutes = A.Permission_Pending_TimeOut_In_Minutes
                    End With
                    A.PermissionState = Security.PermissionRequest.EnumPermissionState.Pending
                    PermissionRequestCheck(B)
                ' Later checks while Pending do nothing until PermissionHasTimedOut reports true.
                ' Granted and Denied states are not revisited.
                Case Security.PermissionRequest.EnumPermissionState.Pending
                    If A.PermissionHasTimedOut() Then
                        A.AlertSourceID = A.ItemGUID
                        With B
                            .AlertTitle = A.AlertTitle
                            .PermissionRequestType = A.PermissionRequestType
                            .Permission_Pending_TimeOut_In_Minutes = A.Permission_Pending_TimeOut_In_Minutes
                        End With
                        ' The timeout is applied to B's root order, which becomes Denied.
                        PermissionTimedOutCheck(B)
                    End If
            End Select
        End If
    End Sub

#End Region

#Region "Common"
    ''' <summary>
    ''' An empty or Nothing GUID returns Nothing without a search. Otherwise the account queue is
    ''' searched by item GUID.
    ''' </summary>
    Friend Function GetRootOrder(RootOrderGUID As String, AccountID As String) As Order
        Dim s As String = RootOrderGUID
        If s = Nothing Then
            Return Nothing
        End If
        Return Master.DataManager.PoolOfOrderQue(AccountID).Items.FirstOrDefault(Function(s1) CommonShared.ItemGUIDEquals(s1, s))
    End Function

    ''' <summary>
    ''' Uses the order's own RootOrderGUID and accountID, so an order with no root yields Nothing.
    ''' </summary>
    Friend Function GetRootOrder(o As OrderBase) As Order
        Dim rootOrderGUID As String = o.RootOrderGUID
        If rootOrderGUID = Nothing Then
            Return Nothing
        End If
        Return Me.GetRootOrder(rootOrderGUID, o.accountID)
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no ParentGUID or the root cannot be found.
    ''' </summary>
    Private Function GetParentOrder(A As Abstracts.OrderBase) As Order
        If A.ParentGUID = Nothing Then
            Return Nothing
        End If
        Dim rootOrder As Order = Me.GetRootOrder(A)
        If rootOrder Is Nothing Then
            Return Nothing
        End If
        ' The root itself is the parent when ParentGUID names it directly.
        If rootOrder.ItemGUID = A.ParentGUID Then
            Return rootOrder
        End If
        ' Otherwise the parent is looked up among the root's historical orders.
        Return rootOrder.GetHistoricalOrderByOrderGUID(A.ParentGUID)
    End Function

#End Region

End Class
End Namespace
