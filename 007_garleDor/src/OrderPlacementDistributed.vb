' Splits one existing order into several child orders spread across price levels, and then
' attaches or places them. GetData checks the input and takes a quote for the symbol. It copies
' the associated order and strips that copy down, then lets DoDirectApplication overwrite the
' chosen fields. Next it fixes the starting price and price type from the selected price style.
' GetList then fans the template out into one order per level, each with its own quantity and
' price offset. Last, the orders are optionally wrapped in a permission request and routed by the
' order directive.
Imports garleDor.Abstracts
Imports garleDor.Addin

<Serializable()> Public NotInheritable Class OrderPlacementDistributed
    Inherits StrategyUtilityBase
    Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Return New AddinClassInfo With {.Title = "[i] Order Distributed Placement",
                                            .Description = "Places orders in an distributed manner based on various parameters. Orders may be placed in a various schemes like pyramid or linear to take advantage of improving price levels.",
                                            .UniqueGUID = "900B8C93-049A-4F08-A188-C2C3ECD9C6A1",
                                            .AddinType = AddinClassInfo.EnumAddinType.Order_Management,
                                            .QuickInfoURL = "http://www.help-docs.example/DataWarehouse/Help/Manual/05_Working_With_garleDor/_Strategies/Strategy_Reference/Strategy_Utility/20_Order_Distributed_Placement.htm",
                                             .Version = 1,
                                            .Released = New Date(2017, 4, 18)}
        End Get
    End Property

    Public Function GetData(ByVal e As OrderPlacementDistributedInput) As StrategyUtilityOutput
        Dim Output As New StrategyUtilityOutput
        ' Invalid input returns its own errors, with a generic message added only when the input
        ' carried none.
        If Not e.IsValid Then
            Output.Errors.Clear()
            Output.Errors.Add(e.Errors)
            If Not Output.Errors.HasErrors Then Output.Errors.Add("Check input")
            Return Output
        End If

        ' Without an explicit symbol, the associated order's symbol is used, so the quote always
        ' matches the order being split.
        If Not e.Apply_Symbol Then e.Symbol = e.AssociatedOrderInfo.AssociatedOrder.symbol
        Dim Quote = e.garleDor.Data.Quote(e.Symbol)
        ' Every start price and level spacing below is read from this quote, so an unready quote
        ' stops the whole run.
        If Not Quote.IsDataReady Then
            Output.Errors.Add("Quote not Ready input")
            Return Output
        End If
        'Step 1 : Create a copy and apply direct changes 
        Dim NewOrder = e.AssociatedOrderInfo.AssociatedOrder.Copy
        Dim NewOrdersList As New List(Of Order)
        ' The root order is required for every directive, not only for adding to the root leg.
        Dim RootParent = e.garleDor.Order.GetAssociatedRootOrder(e.AssociatedOrderInfo)
        If RootParent Is Nothing Then
            Output.Errors.Add("Requires Root order")
            Return Output
        End If
        ' The copy loses its sub-orders, selectors and conditions and gets a new GUID and client
        ' ID, so it is an independent plain template and never a duplicate identity of the
        ' original.
        NewOrder.DropSubOrders()
        NewOrder.DropSymbolsSelector()
        NewOrder.DropAllConditions()
        NewOrder.RenewGUID()
        NewOrder.ReIssueClientID()
        NewOrder.orderType = Order.EnumOrderType.Simple_Execute
        NewOrder.IsLinked = False
        ' This runs before price selection, so an applied quantity or action is what GetList later
        ' distributes.
        DoDirectApplication(e, NewOrder, Quote)



        'If the current order has a price requiring a price reference. It must be specified
        If Not ((NewOrder.priceType = OrderBase.EnumPriceType.Limit OrElse
            NewOrder.priceType = OrderBase.EnumPriceType.Stop_Limit OrElse
           NewOrder.priceType = OrderBase.EnumPriceType.Stop) AndAlso e.Price_Action_Type_Style = OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Current_Order_Leg) Then
            ' With Current_Order_Leg, an order that already has a limit, stop or stop-limit price
            ' skips this whole block and keeps its copied prices. An order without such a price
            ' reaches this line and falls back to Limit_At_MID.
            If (e.Price_Action_Type_Style = OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Current_Order_Leg) Then
                If NewOrder.priceType <> OrderBase.EnumPriceType.Limit AndAlso NewOrder.priceType <> OrderBase.EnumPriceType.Stop_Limit AndAlso NewOrder.priceType <> OrderBase.EnumPriceType.Stop Then
                    e.Price_Action_Type_Style = OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Limit_At_MID
                End If
            End If

            ' Every style writes its start price into limitPrice first. The next Select moves it
            ' into stopPrice where the style needs one.
            Select Case e.Price_Action_Type_Style
                Case OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Limit_At_PRICE, OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Stop_At_PRICE, OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Stop_Limit_At_PRICE
                    NewOrder.limitPrice = Quote.lastTrade
                Case OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Limit_At_BID, OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Stop_At_BID, OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Stop_Limit_At_BID
                    NewOrder.limitPrice = Quote.bid
                Case OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Limit_At_ASK, OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Stop_At_ASK, OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Stop_Limit_At_ASK
                    NewOrder.limitPrice = Quote.ask
                Case OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Limit_At_MID, OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Stop_At_MID, OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Stop_Limit_At_MID
                    NewOrder.limitPrice = Quote.mid
                Case OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Limit_From_Custom_Price, OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Stop_Limit_From_Custom_Price, OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Stop_From_Custom_Price
                    NewOrder.limitPrice = e.Custom_Start_Price
            End Select

        End If
        'Symbolize the order to a limit order always.
        Select Case e.Price_Action_Type_Style
            ' Current_Order_Leg matches none of these cases, so it keeps the copied price type and
            ' prices.
            Case OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Limit_At_PRICE, OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Limit_At_BID, OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Limit_At_ASK,
                OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Limit_At_MID, OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Limit_From_Custom_Price
                NewOrder.stopPrice = 0
                NewOrder.priceType = OrderBase.EnumPriceType.Limit
            Case OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Stop_At_PRICE, OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Stop_At_BID,
                OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Stop_At_ASK, OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Stop_At_MID, OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Stop_From_Custom_Price
                ' For a plain stop the start price moves to stopPrice and limitPrice is cleared,
                ' so GetList offsets only the stop.
                NewOrder.stopPrice = NewOrder.limitPrice
                NewOrder.limitPrice = 0
                NewOrder.priceType = OrderBase.EnumPriceType.Stop
            Case OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Stop_Limit_At_ASK, OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Stop_Limit_At_BID, OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Stop_Limit_At_PRICE,
                OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Stop_Limit_At_MID, OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Stop_Limit_From_Custom_Price
                NewOrder.priceType = OrderBase.EnumPriceType.Stop_Limit
                ' Stop-limit keeps both prices equal here. GetList later moves the limit away by
                ' Limit_Offset.
                NewOrder.stopPrice = NewOrder.limitPrice
        End Select
        If e.Deactive_Associated_Leg Then
            ' Only the original leg is changed here, not the new orders.
            e.AssociatedOrderInfo.AssociatedOrder.priceType = OrderBase.EnumPriceType.onMissedTrade
        End If
        If e.Disassociate_With_Orignal_Order Then
            ' Clearing both GUIDs detaches the new orders from the original order tree.
            NewOrder.ParentGUID = Nothing
            NewOrder.RootOrderGUID = Nothing
        End If
        If e.Disassociate_With_Orignal_Robot_Order_Info Then
            NewOrder.RemoveRobotInfo()
        End If
        NewOrder.IsLinked = False
        ' An empty result means GetList either had nothing to build or caught an exception.
        NewOrdersList = GetList(e, NewOrder, Quote)
        If NewOrdersList.Count = 0 Then
            Output.Errors.Add("Unable to build distributed orders")
            Return Output
        End If
        If e.Permission_Request_Type <> Security.PermissionRequest.EnumRequestType.NotDefined Then
            ' With a permission request, all level orders become children of one Watch order, so
            ' the list routed below holds a single order.
            Dim RequestOrder As New Order
            Dim request = New Security.PermissionRequest(e.Permission_Request_Type) With {.AlertTitle = "Distribute Order "}
            RequestOrder.orderType = Order.EnumOrderType.Watch
            RequestOrder.RequestPermission(request)
            NewOrdersList.ForEach(Sub(o) RequestOrder.Add(o))
            NewOrdersList.Clear()
            NewOrdersList.Add(RequestOrder)
        End If
        Select Case e.Order_Directive
            Case OrderPlacementDistributedInput.EnumOrderDirective.Place_Orders_By_Adding_To_Current_leg
                ' Each directive decides where the orders go: as children of the associated leg,
                ' as children of the root order, or straight to placement.
                NewOrdersList.ForEach(Sub(o) e.AssociatedOrderInfo.AssociatedOrder.Add(o))
            Case OrderPlacementDistributedInput.EnumOrderDirective.Place_Orders_By_Adding_To_Root_leg
                NewOrdersList.ForEach(Sub(o) RootParent.Orders.Add(o))
            Case OrderPlacementDistributedInput.EnumOrderDirective.Place_Orders_Directly
                e.garleDor.Order.PlaceOrders(NewOrdersList)
        End Select

        ' Success is reported as one status item, whatever the number of orders created.
        Output.Add(New StrategyUtilityItemStatus(True))
        Return Output
    End Function
    ''' <summary>
    ''' Each Apply_ flag copies only its own field onto the template order. Fields without a flag
    ''' keep the values copied from the associated order.
    ''' </summary>
    Private Sub DoDirectApplication(ByVal A As OrderPlacementDistributedInput, ByVal B As Order, ByVal C As Quote)
        ' The requested quantity is used as entered, or converted from a money amount with
        ' By_Dollar_Amount, rounding down, as OrderAdjustment does.
        If A.Apply_Quantity Then B.orderedQuantity = If(A.Conversion_Type = MarketMath.EnumShareConversionType.By_Dollar_Amount, MarketMath.ConvertShares(C, A.Convert_Using, CInt(A.orderedQuantity), A.Conversion_Type, MarketMath.EnumShareConversionTypeRoundingDirection.Down, 0), CInt(A.orderedQuantity))
        If A.Apply_Account Then B.accountID = A.AccountID
        If A.Apply_Symbol Then B.symbol = A.Symbol
        If A.Apply_Order_Action Then B.orderAction = A.orderAction
        If A.Apply_Order_Term Then B.orderTerm = A.Order_Term
    End Sub
    ''' <summary>
    ''' Builds one order per level from template B. The list of price offsets and the list of
    ''' quantities are indexed together by level.
    ''' </summary>
    Private Function GetList(ByVal A As OrderPlacementDistributedInput, ByVal B As Order, ByVal C As Quote) As List(Of Order)
        Dim OrdersList As New List(Of Order)
        Dim offset_price As New List(Of Decimal)
        Dim qty_list As New List(Of Decimal)
        ' This starts as the template's full quantity. The pyramid branch uses it as the total to
        ' share out.
        Dim qty_each_level As Decimal = B.orderedQuantity
        ' Descending steps prices downward (-1) and any other choice steps upward.
        ' Auto-invert flips this for short sales.
        Dim distribute_direction As Decimal = If(A.Distribute_Direction = OrderPlacementDistributedInput.EnumDistributionDirection.Descending, -1, 1)
        If A.Auto_Invert_Direction And B.IsSoldShort Then distribute_direction = Decimal.Negate(distribute_direction)
        Try

            For z = 0 To A.Total_Levels - 1 Step 1
                ' The offset for level z is (z × spacing + initial offset) × direction. For
                ' example, with spacing 0.10, initial offset 0.05 and a descending direction, the
                ' levels get −0.05, −0.15 and −0.25.
                offset_price.Add((CDec((z * MarketMath.GetOffsetPrice(C.lastTrade, A.Absolute_Spacing, A.Absolute_Spacing_Unit, C))) * distribute_direction) + A.GetInitialPriceOffset(C) * distribute_direction)
            Next

            Select Case A.Distribution_Style
                Case OrderPlacementDistributedInput.EnumDistributionStyle.Linear
                    ' CInt rounds half to even. For example, 100 over 3 levels gives 33 each, 99
                    ' in total. 2 shares over 5 levels gives 0, which is raised to 1 each, 5 in
                    ' total.
                    qty_each_level = CInt(B.orderedQuantity / A.Total_Levels)
                    If qty_each_level < 1 Then qty_each_level = 1
                    For z = 0 To A.Total_Levels - 1 Step 1
                        qty_list.Add(qty_each_level)
                    Next
                Case OrderPlacementDistributedInput.EnumDistributionStyle.Pyramid
                    Dim data As New List(Of Decimal)
                    Dim base_lenght = CInt(B.orderedQuantity * A.Pyramid_Base_Ratio)
                    Dim a1 = A.Pyramid_Apex_Ratio
                    Dim b1 = A.Pyramid_Base_Ratio
                    Dim X1 = 0
                    Dim X2 = 1
                    Dim Y1 = a1
                    ' The slope runs from the apex ratio at X = 0 to the base ratio at X = 1, so
                    ' the level weights follow a line between the two ratios.
                    Dim m = DataHelper.GetSlope(a1, b1, X1, X2) ' (Y2 - Y1) / (X2 - X1)
                    Dim Ypoint As Decimal
                    For z = 1 To A.Total_Levels Step 1
                        ' Ypoint is z / Total_Levels. For 4 levels that gives 0.25, 0.5, 0.75 and
                        ' 1.0.
                        Ypoint = (100 / A.Total_Levels * z / 100)
                        data.Add(DataHelper.GetYIntercept(m, Ypoint, Y1))
                    Next
                    For Each item In data
                        ' Each level gets its share of the total. For example, weights 1, 2 and 3
                        ' on 100 shares give CInt(16.67) = 17, 33 and 50.
                        qty_list.Add(CInt(qty_each_level * (item / data.Sum())))
                    Next
            End Select
            ' For auto-inverted short sales the quantities are reversed, so the largest size pairs
            ' with the opposite end of the price ladder.
            If A.Auto_Invert_Direction And B.IsSoldShort Then qty_list.Reverse()
            ' This is true only for the Stop_Limit_* styles. Those names are the only ones
            ' containing "STOP_LIMIT".
            Dim HasStopAndLimit = A.Price_Action_Type_Style.ToString.ToUpper.Contains("STOP_LIMIT")
            For z = 0 To A.Total_Levels - 1 Step 1
                Dim new_order As New Order
                ' Each level is a fresh copy of the template with its own GUID and client ID.
                new_order.CopyFrom(B)
                new_order.RenewGUID()
                new_order.ReIssueClientID()
                ' Any distribution style other than Linear or Pyramid leaves qty_list empty. This
                ' Item call then throws, and the catch returns an empty list.
                new_order.orderedQuantity = CLng(qty_list.Item(z))
                ' For custom-price styles the offset is applied even when the start price is not
                ' positive. This keeps the ladder from being skipped when Custom_Start_Price is
                ' zero.
                If new_order.stopPrice > 0 OrElse (A.IsFrom_Custom_Price AndAlso A.Price_Action_Type_Style.ToString.ToUpper.Contains("STOP")) Then
                    new_order.stopPrice += offset_price.Item(z)
                End If
                If new_order.limitPrice > 0 OrElse (A.IsFrom_Custom_Price AndAlso A.Price_Action_Type_Style.ToString.ToUpper.Contains("LIMIT")) Then
                    new_order.limitPrice += offset_price.Item(z)
                End If
                If (HasStopAndLimit) Then
                    ' The limit moves one more Limit_Offset in the direction of distribution. For
                    ' example, with stop 10.00, a limit offset of 0.05 and a descending direction,
                    ' the limit is 9.95.
                    new_order.limitPrice += MarketMath.GetOffsetPrice(C.lastTrade, A.Limit_Offset, A.Limit_Offset_Unit, C) * distribute_direction
                End If

                OrdersList.Add(new_order)
            Next
        Catch ex As Exception
            ' Partial results are dropped, so GetData only sees a complete set of levels or none
            ' at all.
            OrdersList.Clear()
        End Try
        ' Any exception above discards all levels built before it, so an empty list is returned.
        Return OrdersList
    End Function
End Class
