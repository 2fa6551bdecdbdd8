' Stored prepared orders are looked up by name in an account's Prepared_Orders pool, copied into
' fresh Order objects and placed through PlaceOrder, so the pooled item is never mutated. The same
' class also bulk-cancels queued or listed orders, purges cancelled order lists, reads account
' positions and works out the trigger price for queued orders. Failures are mostly reported
' through GenericResponse or BasicResponse error lists rather than thrown. Several readers swallow
' exceptions and return an empty list instead.
Imports garleDor.Abstracts
Imports garleDor.Interfaces
Imports garleDor.Data
Imports garleDor.Data.DataContainers
Imports garleDor.Response
Imports garleDor.Addin
Namespace Core
Partial Public NotInheritable Class OrderApplication
    Inherits BaseApplication
    Implements IAddInOrderApplicationInterface


    Sub ConvertSharesLots(ByVal o As Order)
        ' Orders that need no conversion are left untouched. The quote is fetched with
        ' GetQuoteOrAdd, so an unknown symbol gets an entry in the data application.
        If Not o.RequiresSharesLotsConversion() Then Exit Sub
        Dim QuoteID As Abstracts.Quote = GetMaster.Applications.Data.GetQuoteOrAdd(o.Quote.symbol)
        ' A lastTrade of zero or less means there is no trade price to convert with, so the order
        ' silently keeps its lot-based quantity.
        If QuoteID.lastTrade > 0 Then
            o.orderedQuantity = Abstracts.MarketMath.ConvertShares(QuoteID, o.orderedQuantity, Abstracts.MarketMath.EnumShareConversionType.Lot, Abstracts.MarketMath.EnumShareConversionTypeRoundingDirection.Round, 0)
            ' Marks orderedQuantity as now holding shares and then syncs the quantity, so the
            ' converted value reaches wherever SyncOrderedQuantity pushes it.
            o.ShareConversionType = Abstracts.MarketMath.EnumShareConversionType.Shares
            o.SyncOrderedQuantity()
        End If
    End Sub

    ''' <summary>
    ''' Any failure, including a missing add-in, a bad type name or an exception from GetData,
    ''' yields an empty list rather than an error.
    ''' </summary>
    Private Function GetSymbolsFromSymbolSelector(ByVal selectorSetting As SymbolSelectorSetting) As List(Of String)

        Dim l As New List(Of String)
        Try
            Dim strategy = Master.Applications.Strategy.LoadAddin(selectorSetting.Addin)
            If strategy Is Nothing Then
                Return l
            End If
            ' The input object's concrete type comes from the DLL and type name stored in the
            ' setting. CopyFrom then fills it with the setting's own input values before it is
            ' handed to the strategy.
            Dim InputBaseObject As InputBase = Abstracts.SuperSubBaseAbstract.CreateObjectInstance(selectorSetting.Input.MappedAssemblyReferenceDLL, selectorSetting.Input.MappedAssemblyReferenceTypeName)
            InputBaseObject.CopyFrom(selectorSetting.Input)

            Dim gc = strategy.GetData(InputBaseObject)
            l = gc.Data
        Catch ex As Exception
        End Try
        Return l
    End Function

    Function PlacePreparedOrderByNameIntoAccount(ByVal PreparedOrderName As String, ByVal TargetAccountID As String) As GenericResponse(Of Order) Implements IAddInOrderApplicationInterface.PlacePreparedOrderByNameIntoAccount
        Dim Response As New GenericResponse(Of Order)
        ' The prepared order is looked up in the target account's own pool, so the name must exist
        ' there.
        Dim r As GenericResponse(Of PreparedOrder) = GetPreparedOrderByName(PreparedOrderName, TargetAccountID)

        ' On a failed lookup the response carries only the lookup errors, and Data stays unset.
        If r.Errors.Any Then
            Response.Errors.Add(r.Errors)
            Return Response
        End If

        Response.Data = New Order
        Response.Data.CopyFrom(r.Data)
        ' The account ID is overwritten and then synced, so the copy is placed under
        ' TargetAccountID whatever account the stored order carried.
        Response.Data.accountID = TargetAccountID
        Response.Data.SyncAccountID()
        ' Response reports errors from the lookup and from placing the order.
        Try
            ' PlacePreparedOrderCopy places yet another copy, so Response.Data keeps the status
            ' and Message copied from the stored order, not those of the placed order.
            Response.Errors.Add(PlacePreparedOrderCopy(Response.Data).Errors)
        Catch ex As Exception
            Response.Errors.Add(ex)
        End Try

        Return Response
    End Function

    Function PlacePreparedOrderByName(ByVal PreparedOrderName As String, ByVal AccountID As String) As GenericResponse(Of Order) Implements IAddInOrderApplicationInterface.PlacePreparedOrderByName
        Dim Response As New GenericResponse(Of Order)
        ' Same flow as PlacePreparedOrderByNameIntoAccount, except the order keeps whatever
        ' account ID the stored prepared order had.
        Dim r As GenericResponse(Of PreparedOrder) = GetPreparedOrderByName(PreparedOrderName, AccountID)

        If r.Errors.Any Then
            Response.Errors.Add(r.Errors)
            Return Response
        End If

        Response.Data = New Order
        Response.Data.CopyFrom(r.Data)
        Try
            Response.Errors.Add(PlacePreparedOrderCopy(Response.Data).Errors)
        Catch ex As Exception
            Response.Errors.Add(ex)
        End Try

        Return Response
    End Function

    Sub PlacePreparedOrder(ByVal o As Order) Implements IAddInOrderApplicationInterface.PlacePreparedOrder
        ' The response from placing is ignored and any exception is swallowed, so the caller gets
        ' no feedback at all.
        Try
            PlacePreparedOrderCopy(o)
        Catch ex As Exception

        End Try
    End Sub

    Private Function PlacePreparedOrderCopy(ByVal o As Order) As GenericResponse(Of Order)
        Dim no As New Order
        ' The copy protects the caller's order. The status is reset to AddedToOrderQue and Message
        ' is cleared, because Message is the field GetPreparedOrderByName matches names against.
        no.CopyFrom(o)
        no.orderStatus = Abstracts.OrderBase.EnumOrderStatus.AddedToOrderQue
        no.Message = Nothing
        Return PlaceOrder(no)
    End Function

    Function PlaceOrderIntoPreparedQueue(ByVal o As Order) As GenericResponse(Of Order) Implements IAddInOrderApplicationInterface.PlaceOrderIntoPreparedQueue
        Dim Response As New GenericResponse(Of Order)
        Try
            Dim no As New Order
            no.CopyFrom(o)
            ' Status Prepared is set on a private copy, and PlaceOrder's own response is
            ' discarded.
            no.orderStatus = Abstracts.OrderBase.EnumOrderStatus.Prepared
            PlaceOrder(no)
            ' The copy is taken after PlaceOrder runs, so it reflects any changes PlaceOrder made
            ' to no.
            Response.Data = no.Copy
        Catch ex As Exception
            ' The exception detail is dropped, and only the text "Failed" is reported.
            Response.Errors.Add("Failed")
        End Try
        Return Response
    End Function

    Function RemoveCancelledOrders() As BasicResponse Implements IAddInOrderApplicationInterface.RemoveCancelledOrders
        Dim Response As New BasicResponse
        Try
            For Each pool In Master.DataManager(DataPoolManager.EnumServicesSubTypes.OrderList)
                ' Cancelled lists are only marked during the loop and then removed in a second
                ' pass, so the collection is not altered while it is being iterated.
                pool.Value.Items.ForLoopSafeForRemoval(Sub(o As Abstracts.OrderList)
                                                           If o.IsCancelled() Then
                                                               o.MarkForRemoval()
                                                           End If
                                                       End Sub)
                pool.Value.Items.RemoveAllMarkedForRemoval()
            Next
        Catch ex As Exception
            Response.Errors.Add("Failed")
        End Try
        Return Response
    End Function

    Function GetPreparedOrdersNameList(ByVal AccountID As String) As List(Of String) Implements IAddInOrderApplicationInterface.GetPreparedOrdersNameList
        Dim result As New List(Of String)
        Try

            ' Null items are skipped. PreparedOrder items report their Title, while plain Order
            ' items report their Message. Because the result is assigned only after ToList
            ' completes, an exception leaves the list empty.
            result = Master.DataManager.PoolsByAccount(DataPoolManager.EnumServicesSubTypes.Prepared_Orders, AccountID).Items.Where(Function(i As Order) i IsNot Nothing).Select(Function(o As Order)
                                                                                                                                                                                   If TypeOf o Is PreparedOrder Then
                                                                                                                                                                                       Return DirectCast(o, PreparedOrder).Title
                                                                                                                                                                                   Else
                                                                                                                                                                                       Return o.Message
                                                                                                                                                                                   End If
                                                                                                                                                                               End Function).ToList()

        Catch ex As Exception

        End Try
        Return result
    End Function

    Function GetPreparedOrderByName(ByVal PreparedOrderName As String, ByVal AccountID As String) As GenericResponse(Of PreparedOrder)
        Dim Response As New GenericResponse(Of PreparedOrder)
        Try
            ' The match is on Message with exact string equality. If several items share a name,
            ' the first one in pool order wins.
            Dim o As Order = Master.DataManager.PoolsByAccount(DataPoolManager.EnumServicesSubTypes.Prepared_Orders, AccountID).Items.FirstOrDefault(Function(i) DirectCast(i, Order).Message = PreparedOrderName)
            If o Is Nothing Then
                Response.Errors.Add("None found")
            Else
                ' Either way the caller receives a separate object: a copy, or a new PreparedOrder
                ' built from a plain Order. Edits to the result therefore do not touch the pooled
                ' item.
                If TypeOf o Is PreparedOrder Then
                    Response.Data = o.Copy
                Else
                    Response.Data = New PreparedOrder(o)
                End If
            End If
        Catch ex As Exception
            Response.Errors.Add(ex)
        End Try
        Return Response
    End Function

    Function GetAccountPositionsPerSymbol(ByVal accountID As String, ByVal symbol As String) As List(Of AccountPosition) Implements IAddInOrderApplicationInterface.GetAccountPositionsPerSymbol
        Dim l As New List(Of AccountPosition)
        Try
            ' Symbols are compared exactly. If the account has no pool or the lookup throws, the
            ' result is an empty list.
            l = Master.DataManager.PoolOfAccountPositions(accountID).Items.Where(Function(i) DirectCast(i, AccountPosition).symbol = symbol).Cast(Of AccountPosition).ToList()
        Catch ex As Exception

        End Try
        Return l
    End Function

    Function GetAccountPositionsPerAccountID(ByVal accountID As String) As List(Of AccountPosition) Implements IAddInOrderApplicationInterface.GetAccountPositionsPerAccountID
        Dim l As New List(Of AccountPosition)
        Try
            l = Master.DataManager.PoolOfAccountPositions(accountID).Items.Where(Function(i As AccountPosition) i IsNot Nothing).Cast(Of AccountPosition).ToList
        Catch ex As Exception

        End Try
        Return l
    End Function

    Function CancelAllOrdersInQueue(ByVal accountID As String) As BasicResponse Implements IAddInOrderApplicationInterface.CancelAllOrdersInQueue
        Return CancelAllOrders(DataPoolManager.EnumServicesSubTypes.Order_Que, accountID)
    End Function

    Function CancelAllOrders(ByVal accountID As String) As BasicResponse Implements IAddInOrderApplicationInterface.CancelAllOrders
        Return CancelAllOrders(DataPoolManager.EnumServicesSubTypes.OrderList, accountID)
    End Function

    Private Function CancelAllOrders(ByVal CancelType As DataPoolManager.EnumServicesSubTypes, ByVal accountID As String) As BasicResponse
        Dim Response As New BasicResponse
        Try
            ' ToList takes a snapshot first, so CancelOrder can change the pool without disturbing
            ' the iteration. An exception stops the loop partway and is recorded in the response.
            Master.DataManager.PoolsByAccount(CancelType, accountID).Items.ToList().ForEach(Sub(o As Order)
                                                                                                Master.Applications.Order.CancelOrder(o)
                                                                                            End Sub)
        Catch ex As Exception
            Response.AddError(ex)
        End Try
        Return Response
    End Function

    ''' <summary>
    ''' Returns the price the queued order should use, or -1 meaning do not queue. Quote-based price
    ''' types need ready quote data. Other types take the executed price of the related order in the
    ''' root pair, or, for an entering trade with no related order, the base variable price.
    ''' </summary>
    Private Function IsQueuedConditionMet(ByVal o As OrderBase, ByVal q As Abstracts.Quote) As Decimal
        If Not q.IsDataReady AndAlso IsPriceDependent(o.priceType) Then
            'order placed with vwap, first quote is going to be zero, do not queue
            Return -1
        ElseIf IsPriceDependent(o.priceType) Then
            ' Here the quote is ready, so the price is derived directly from it for the order's
            ' price type.
            Return Order.GetBaseVariblePrice(o.priceType, q)
        Else
            'get the root order, if the pir is cancelled then no need to queue
            Dim ro = GetRootOrder(o)

            ' Without a root order there is no pair to relate to, so the order is not queued.
            If ro Is Nothing Then
                Return -1
            End If

            ' A root marked Order_Pair_Removed, as CloseOrderBlock does, stops every later order
            ' in that pair from queuing.
            If ro.LastAssociatedOrderStatus = Abstracts.OrderBase.EnumOrderStatus.Order_Pair_Removed Then
                Return -1
            Else
                'get the positoin of the relative order
                Dim pi = ro.GetRelativeOrder(o)
                Dim p As Decimal
                If pi Is Nothing Then
                    'position not found in the pir
                    'if the order is entering a trade
                    If o.IsEnteringTrade() Then
                        'get the Base Variable Price
                        p = Order.GetBaseVariblePrice(o.priceType, q)
                    Else
                        'else do not queue
                        p = -1
                    End If
                Else
                    'if the order is already in the pir then use that price
                    p = pi.executedPrice
                End If
                Return p
            End If
        End If
    End Function

    Private Function IsPriceDependent(ByVal pt As OrderBase.EnumPriceType) As Boolean
        Select Case pt
            ' These twelve types all take their price from live quote fields. Every other type is
            ' treated as not quote-driven.
            Case OrderBase.EnumPriceType.Bid,
                 OrderBase.EnumPriceType.Ask,
                 OrderBase.EnumPriceType.Last,
                 OrderBase.EnumPriceType.Mid,
                 OrderBase.EnumPriceType.Open,
                 OrderBase.EnumPriceType.Close,
                 OrderBase.EnumPriceType.VWAP,
                 OrderBase.EnumPriceType.VWAP_Bid,
                 OrderBase.EnumPriceType.VWAP_Ask,
                 OrderBase.EnumPriceType.VWAP_Mid,
                 OrderBase.EnumPriceType.High,
                 OrderBase.EnumPriceType.Low
                Return True
        End Select
        Return False
    End Function

    Private Function PriceMeetsCondition(ByVal o As Order) As Boolean

        ' AndAlso short-circuits, so IsPriceConditionMet is evaluated only for orders that pass
        ' ValidateCondition.
        Return ValidateCondition(o) AndAlso IsPriceConditionMet(o)

    End Function

    Private Sub SetPositionToZero(ByVal ap As AccountPosition)
        ' The closing order is placed immediately and is not linked to any root order.
        PlaceOrder(GetCloseOrder(ap.ConvertToOrder()))
    End Sub

    ''' <summary>
    ''' Unlike SetPositionToZero, the closing order is linked to the root's IDs and sent to the
    ''' queue. The root is also flagged Order_Pair_Removed, so IsQueuedConditionMet then returns -1
    ''' for orders in that pair.
    ''' </summary>
    Private Sub CloseOrderBlock(ByVal rootOrder As [Order], ByVal ap As AccountPosition)
        Dim o As Order = ap.ConvertToOrder()
        o = GetCloseOrder(o)
        o.SyncIDInfo(rootOrder)
        rootOrder.LastAssociatedOrderStatus = Abstracts.OrderBase.EnumOrderStatus.Order_Pair_Removed
        AddToQue(o)
    End Sub

End Class
End Namespace
