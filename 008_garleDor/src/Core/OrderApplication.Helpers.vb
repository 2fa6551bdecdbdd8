Imports garleDor.Abstracts
Imports garleDor.Data.DataContainers

Namespace Core
Partial Public NotInheritable Class OrderApplication
    Inherits BaseApplication

    Private _PracticeOrderSequence As Integer

#Region "Queued conditional orders"

    ''' <summary>
    ''' A status order whose price condition is met goes out as a plain order without its
    ''' conditions; the queued carrier is removed.
    ''' </summary>
    Private Sub PlacePriceConditionOrder(ByVal o As Order)
        Dim t = CType(o.Copy, Order)
        With t
            .DropAllConditions()
            .RenewGUID()
            .MarkedForRemoval = False
            .orderType = OrderBase.EnumOrderType.Single
        End With
        PlaceOrder(t)
        o.MarkForRemoval()
        o.MarkIsDirty()
    End Sub

    ''' <summary>A cross-over order goes once its price is met and it can still be cancelled (it has not gone out).</summary>
    Private Function CanProcessCrossOver(ByVal o As Order) As Boolean
        Return o.CanCancel AndAlso IsPriceConditionMet(o)
    End Function

    ''' <summary>The working orders of the account in the same symbol are cancelled, and the cross-over order is placed in their stead.</summary>
    Private Sub CancelAndReplace(ByVal o As Order)
        For Each w In GetOrderListUsingFunction(o.accountID, Function(r) r IsNot Nothing AndAlso r.CanCancel AndAlso CommonShared.StringEquals(r.symbol, o.symbol))
            CancelOrder(w, DataPoolManager.EnumServicesSubTypes.OrderList)
        Next
        PlacePriceConditionOrder(o)
    End Sub

#End Region

#Region "Practice orders"

    ''' <summary>A row of a practice order list is tried for a fill.</summary>
    Private Sub StartPracticeOrderThroughMunger(ByVal o As BaseAbstract)
        If TypeOf o Is OrderList Then ProcessOrderExecutedOnPracticeAccount(CType(o, OrderList))
    End Sub

    ''' <summary>A practice order number: the time on this computer and a running count, so no two are the same.</summary>
    Private Function GetNextPracticeOrderID() As String
        Return Master.GetCurrentTimeOnMyComputer().ToString("yyMMddHHmmss") & Threading.Interlocked.Increment(_PracticeOrderSequence).ToString("0000")
    End Function

    ''' <summary>A fresh client order number for a chunk of a split order.</summary>
    Private Function ionClientID() As String
        Return Guid.NewGuid.ToString("N")
    End Function

#End Region

#Region "Cancelling"

    ''' <summary>When the root is cancelled with this leg, the root sends no other leg after it.</summary>
    Private Sub SubOrderOnlyOne(ByVal o As OrderBase)
        Dim r = GetRootOrder(o)
        If r Is Nothing Then Exit Sub
        r.DropAllOrdersInStrategy()
        r.MarkIsDirty()
    End Sub

    ''' <summary>A queued order is cancelled; one whose cancel behaviour is Repeat is queued again as a new order.</summary>
    Private Sub RepeatCancelSameOpenOrder(ByVal o As Order)
        If o Is Nothing Then Exit Sub
        Dim repeat = o.CancelledOrderBehavior = OrderBase.EnumCancelledOrderBehavior.Repeat
        CancelOrder(o)
        If repeat Then
            Dim t = CType(o.Copy, Order)
            With t
                .Reset()
                .RenewGUID()
                .MarkedForRemoval = False
            End With
            AddToQue(t)
        End If
    End Sub

    ''' <summary>A rejected or cancelled order no longer waits in the queue or for its cancel request.</summary>
    Private Sub RemoveOrderbaseFromPendingBuffer(ByVal Response As OrderList)
        For Each t In {DataPoolManager.EnumServicesSubTypes.Order_Que, DataPoolManager.EnumServicesSubTypes.Order_Que_Cancel}
            Dim pool = Master.DataManager.PoolsByAccount(t, Response.accountID)
            Dim found As Boolean
            For Each w In pool.Items.ToList
                Dim q = TryCast(w, OrderBase)
                If q IsNot Nothing AndAlso Not (TypeOf q Is Order AndAlso CType(q, Order).IsFolder) AndAlso Not String.IsNullOrEmpty(q.orderId) AndAlso CommonShared.StringEquals(q.orderId, Response.orderId) Then
                    q.MarkForRemoval()
                    found = True
                End If
            Next
            If found Then pool.RemoveAllByMarkedForRemoval()
        Next
        SaveOrderQue()
    End Sub

    ''' <summary>
    ''' A practice root order whose legs are all gone but that still holds shares in house has its
    ''' positions (those its history counts) closed at market; it is then done and leaves pool s.
    ''' </summary>
    Friend Function CloseAllPositions(ByVal o As Order, ByVal s As DataPoolManager.EnumServicesSubTypes) As Boolean
        If o.HasOrders OrElse o.MarkedForRemoval Then Return False
        Dim closed = CloseAllPositions(GetAccountPositionsBySymbolUsingRootOrder(o.accountID, o))
        If closed Then
            o.TotalFilledOutstanding = 0
            o.MarkForRemoval()
            SavePracticeList(s)
        End If
        Return closed
    End Function

#End Region

#Region "Root orders"

    ''' <summary>The root takes the response of its leg, then sends its next legs (entries before exits).</summary>
    Private Sub CheckRootOrderStatus(ByVal RootOrder As Order, ByVal Response As OrderList)
        UpdateQueContingentOrder(RootOrder, Response)
        If Not RootOrder.MarkedForRemoval Then ProcessQueContingentOrderToMT4(RootOrder)
        SaveOrderQue()
    End Sub

    ''' <summary>An order ready to go is pooled (queue or prepared orders) and the pool is saved.</summary>
    Private Sub ProcessOrderReadyToBeExecuted(ByVal o As Order, ByVal s As DataPoolManager.EnumServicesSubTypes)
        AddToPool(o, s)
        SavePreparedData(s)
    End Sub

    ''' <summary>A position the order closes: the same symbol, on the side the order trades (long or short).</summary>
    Private Function FindRootCounterPosition(ByVal p As BaseAbstract, ByVal o As OrderBase) As Boolean
        Dim ap = TryCast(p, AccountPosition)
        Return ap IsNot Nothing AndAlso CommonShared.StringEquals(ap.symbol, o.symbol) AndAlso ap.LongShort = o.AccountPositionType
    End Function

    ''' <summary>
    ''' The price a desk-worked order is placed from: the quote's price for a quote-priced limit,
    ''' the bid, ask or mid a stop-if-touched type watches, else the last trade; -1 while the quote
    ''' has none.
    ''' </summary>
    Private Function GetTriggerPrice(ByVal o As OrderBase, ByVal q As Quote) As Decimal
        Dim p As Decimal
        If o.IsSpecialLimitPriceType Then
            p = Order.GetBaseVariblePrice(o.priceType, q)
        Else
            Select Case o.priceType
                Case OrderBase.EnumPriceType.StopTouchedIfGTBid, OrderBase.EnumPriceType.StopTouchedIfLTBid
                    p = q.bid
                Case OrderBase.EnumPriceType.StopTouchedIfGTAsk, OrderBase.EnumPriceType.StopTouchedIfLTAsk
                    p = q.ask
                Case OrderBase.EnumPriceType.StopTouchedIfGTMid, OrderBase.EnumPriceType.StopTouchedIfLTMid
                    p = q.mid
                Case Else
                    p = q.lastTrade
            End Select
        End If
        Return If(p > 0, p, -1)
    End Function

#End Region

    ''' <summary>Order list rows by ItemGUID (one entry per row).</summary>
    Private Function ToDictionary(ByVal l As List(Of OrderList)) As Dictionary(Of String, OrderList)
        Dim d As New Dictionary(Of String, OrderList)
        For Each o In l
            If o IsNot Nothing AndAlso Not d.ContainsKey(o.ItemGUID) Then d.Add(o.ItemGUID, o)
        Next
        Return d
    End Function

    ''' <summary>Saves each store queued for saving once (saves asked for within the throttle come as one).</summary>
    Private Sub ProcessFileSaveQueue(ByVal e As System.Reactive.EventPattern(Of Object))
        Dim k As Integer
        While FIleToSave.TryDequeue(k)
            ' A failed save goes to Errors rather than out on the throttle's thread, where it
            ' would end the program; the other queued saves still run.
            Try
                OnSaveDataProcess(CType(k, DataPoolManager.EnumServicesSubTypes))
            Catch ex As Exception
                Errors.Add(ex)
            End Try
        End While
    End Sub

End Class
End Namespace
