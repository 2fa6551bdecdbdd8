' Builds one order from the order leg a strategy is attached to. Depending on the chosen
' directive, it then adjusts that leg in place, attaches the new order under the current or root
' leg, or sends it to the order service. GetData drives the flow: it validates input, reads a
' quote, copies the associated leg and strips the copy down, then applies quantity, action, term,
' account, pricing and tick rounding in a fixed order before dispatching. CalculateLimitPrice
' derives stop and limit prices from a chosen base price plus offsets. GetSourceOrder picks the
' history entry whose order ID a modify request reuses.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Addin

''' <summary>
''' Its settings live in the three properties below and are read during each GetData call, so
''' changing them affects every later order this instance builds.
''' </summary>
<Serializable> Public Class Buy_Manager_Simple
    Inherits StrategyUtilityBase

#Region "Addin Info"
    ''' <summary>
    ''' Registration data for the add-in host; a new info object is built on every read, and the
    ''' GUID string identifies this class to the host.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Dim r As New AddinClassInfo
            r.UniqueGUID = "976E2F69-5383-4E65-80E9-54645CED0746"
            r.AddinType = AddinClassInfo.EnumAddinType.Strategies
            r.Version = 1
            r.Released = New Date(2016, 4, 4)
            r.Title = "[i] Order Placement"
            r.Description = "Places an order based on various parameters."

            Return r
        End Get
    End Property
#End Region

#Region "Property"
    ''' <summary>
    ''' When unset, the order keeps the GUID that GetData renews for it.
    ''' </summary>
    <Display(Description:="When set the order's GUID will be overridden.")> Public Property GUIDOverride As String
    ''' <summary>
    ''' Any value above zero makes the order a limit order at this price and replaces whatever
    ''' CalculateLimitPrice produced; zero or below leaves the pricing alone.
    ''' </summary>
    Public Property LimitPrice As Decimal
    Public Property PriceType As Abstracts.OrderBase.EnumPriceType

#End Region

    ''' <summary>
    ''' Early returns carry only errors and skip the StrategyUtilityItemStatus added at the end, so
    ''' callers should check Errors before relying on that item.
    ''' </summary>
    Public Function GetData(e As Buy_Manager_SimpleInput) As StrategyUtilityOutput
        Dim r As New StrategyUtilityOutput

        ' The input's own errors are copied over; if the input is invalid but gave no error text,
        ' a generic message is added so a rejected input never comes back with an empty error
        ' list.
        If Not e.IsValid Then
            r.Errors.Clear()
            r.Errors.Add(e.Errors)

            If Not r.Errors.HasErrors Then
                r.Errors.Add("Check input")
            End If

            Return r
        End If


        ' The quote comes from the input symbol when Apply_Symbol is set, otherwise from the
        ' associated leg's own symbol; this one quote later feeds share conversion, base prices,
        ' offsets and tick rounding.
        Dim q = If(e.Apply_Symbol, e.garleDor.Data.Quote(e.Symbol), e.garleDor.Data.Quote(e.AssociatedOrderInfo.AssociatedOrder.symbol))

        ' Stops before any order is touched, since prices and tick size both come from this quote.
        If Not q.IsDataReady Then
            r.Errors.Add("Quote not Ready input")
            Return r
        End If

        ' Works on a copy so the template steps below leave the associated leg as it was; the leg
        ' itself is written only where a flag or directive below targets it.
        Dim OrderTemplate = e.AssociatedOrderInfo.AssociatedOrder.Copy
        ' The root order supplies order history, the position account and the symbol and quantity
        ' sources later on, so missing it is fatal here.
        Dim Root = e.garleDor.Order.GetAssociatedRootOrder(e.AssociatedOrderInfo)

        If Root Is Nothing Then
            r.Errors.Add("Requires Root order")
            Return r
        End If

        ' Turns the copy into a standalone single order with a fresh GUID and client ID, carrying
        ' none of the leg's children, symbol selectors or conditions.
        OrderTemplate.DropSubOrders()
        OrderTemplate.DropSymbolsSelector()
        OrderTemplate.DropAllConditions()
        OrderTemplate.RenewGUID()
        OrderTemplate.ReIssueClientID()
        OrderTemplate.orderType = Abstracts.OrderBase.EnumOrderType.Single
        OrderTemplate.IsLinked = False

        ' The copy starts as a market order here; a non-zero Price_Type replaces this later with a
        ' computed price type.
        If e.Apply_Price_Type Then
            OrderTemplate.priceType = Abstracts.OrderBase.EnumPriceType.Market
        End If

        ' Clears prices so none carry over from the leg; only CalculateLimitPrice or the
        ' LimitPrice property set them again.
        OrderTemplate.stopPrice = 0
        OrderTemplate.limitPrice = 0


        OrderTemplate.PermissionRequestType = e.Permission_Request_Type
        If e.Apply_Symbol Then
            OrderTemplate.Quote = New Abstracts.Quote(e.Symbol)
        End If

        ' Quantity must be applied before AllOrNoneORMINIMUM, which compares its threshold against
        ' the ordered quantity set here.
        Shares_Convert(e, q, OrderTemplate)

        If e.Apply_Order_Action Then OrderTemplate.orderAction = e.orderAction
        If e.Apply_Order_Term Then OrderTemplate.orderTerm = e.Order_Term
        If e.Apply_Account Then OrderTemplate.accountID = e.AccountID

        AllOrNoneORMINIMUM(e, OrderTemplate)


        ' Setting the original leg's price type to Invalid deactivates it; the copy was already
        ' taken, so the new order is unaffected.
        If e.Deactive_Associated_Leg Then
            e.AssociatedOrderInfo.AssociatedOrder.priceType = Abstracts.OrderBase.EnumPriceType.Invalid
        End If

        ' Clearing both GUIDs detaches the new order from the parent and root it was copied under.
        If e.Disassociate_With_Orignal_Order Then
            OrderTemplate.ParentGUID = Nothing
            OrderTemplate.RootOrderGUID = Nothing
        End If

        If e.Disassociate_With_Orignal_Robot_Order_Info Then
            OrderTemplate.RemoveRobotInfo()
        End If

        If e.Unlink_Order Then
            OrderTemplate.IsLinked = False
        End If

        ' Pricing errors abort before anything is dispatched; with a zero Price_Type the market
        ' type set above is kept.
        If e.Apply_Price_Type AndAlso e.Price_Type <> 0 Then
            CalculateLimitPrice(OrderTemplate, e, r, q, Root)
            If r.Errors.Any Then Return r
        End If

        ' Runs after pricing so the LimitPrice property wins over any computed limit.
        ApplyGUIDOverride(OrderTemplate)

        ' A price type that is still Invalid, for example one copied from a leg deactivated
        ' earlier, becomes market unless the caller chose to control the price type.
        If OrderTemplate.priceType = Abstracts.OrderBase.EnumPriceType.Invalid AndAlso Not e.Apply_Price_Type Then
            OrderTemplate.priceType = Abstracts.OrderBase.EnumPriceType.Market
        End If

        ' Rounding is the last price step, so it applies to computed prices and to the LimitPrice
        ' override alike.
        RoundPricePerMinTickWithConversion(OrderTemplate, e, q)

        Dim d As Buy_Manager_SimpleInput.EnumOrderDirective = e.Order_Directive

        Select Case d
            ' Copies the template's results onto the original leg instead of creating an order:
            ' prices and price type are always copied, while symbol, action, account and term are
            ' copied only when their Apply flags are set.
            Case Buy_Manager_SimpleInput.EnumOrderDirective.Adjust_Order_Leg_Only
                Dim LegToAdjust = e.AssociatedOrderInfo.AssociatedOrder

                With LegToAdjust
                    If e.Apply_Symbol Then
                        .Quote = New Abstracts.Quote(e.Symbol)
                    End If

                    If e.Apply_Order_Action Then
                        .orderAction = OrderTemplate.orderAction
                    End If
                    If e.Apply_Account Then
                        .accountID = OrderTemplate.accountID
                    End If
                    If e.Apply_Order_Term Then
                        .orderTerm = OrderTemplate.orderTerm
                    End If
                    .limitPrice = OrderTemplate.limitPrice
                    .stopPrice = OrderTemplate.stopPrice
                    .priceType = OrderTemplate.priceType

                End With

                ' Quantity and all-or-none are recomputed against the leg from the same input and
                ' quote rather than copied from the template.
                Shares_Convert(e, q, LegToAdjust)
                AllOrNoneORMINIMUM(e, LegToAdjust)

                If e.Unlink_Order Then
                    LegToAdjust.IsLinked = False
                End If

                If e.Disassociate_With_Orignal_Order Then
                    LegToAdjust.ParentGUID = Nothing
                    LegToAdjust.RootOrderGUID = Nothing
                End If

                If e.Disassociate_With_Orignal_Robot_Order_Info Then
                    LegToAdjust.RemoveRobotInfo()
                End If

            Case Buy_Manager_SimpleInput.EnumOrderDirective.Place_Order_By_Adding_To_Current_leg
                ' The template becomes a child of the associated leg instead of being placed here.
                e.AssociatedOrderInfo.AssociatedOrder.Add(OrderTemplate)
            Case Buy_Manager_SimpleInput.EnumOrderDirective.Place_Order_By_Adding_To_Root_leg
                ' The template is added beside the other orders under the root.
                Root.Orders.Add(OrderTemplate)
            ' Modify_Order shares the direct placement path but first marks the order as a
            ' modification and looks up the order ID it replaces; a failed lookup leaves an error
            ' on the template, which blocks placement below.
            Case Buy_Manager_SimpleInput.EnumOrderDirective.Place_Order_Directly, Buy_Manager_SimpleInput.EnumOrderDirective.Modify_Order

                If e.Order_Directive = Buy_Manager_SimpleInput.EnumOrderDirective.Modify_Order Then
                    OrderTemplate.IsModifedOrder = True
                    AssociatedOrderGetSource(OrderTemplate, e, Root)
                End If

                If OrderTemplate.Errors.HasErrors Then
                    r.Errors.Add(OrderTemplate.Errors)
                Else
                    e.garleDor.Order.PlaceOrder(OrderTemplate)
                End If

            ' Loads order settings from a file into the template, then renews the GUID and client
            ' ID again so orders loaded from the same file get distinct identifiers.
            Case Buy_Manager_SimpleInput.EnumOrderDirective.Place_Order_Directly_From_Order_Template

                If e.Order_Template = Nothing Then
                    r.Errors.Add("'Place_Order_Directly_From_Order_Template' requires a selected template.")
                    Return r
                End If

                If Not IO.File.Exists(e.Order_Template) Then
                    r.Errors.Add("'Order_Template' doesn't exist.")
                    Return r
                End If

                If Not OrderTemplate.LoadFromFile(e.Order_Template) Then
                    r.Errors.Add("'Order_Template' couldn't load template.")
                    Return r
                End If

                OrderTemplate.RenewGUID()
                OrderTemplate.ReIssueClientID()

                ' Or evaluates both flags; either one makes the template take the input symbol and
                ' the root's symbol selector before syncing the order symbol.
                If e.Apply_Symbol Or e.Sync_Symbol Then
                    OrderTemplate.Quote = New Abstracts.Quote(e.Symbol)
                    OrderTemplate.SymbolSelector.CopyFrom(Root.SymbolSelector)
                    OrderTemplate.SyncOrderSymbol()
                End If

                ' Takes quantity and its conversion type from the root so the loaded order matches
                ' the position being managed.
                If e.Sync_Shares_Lots Then
                    OrderTemplate.orderedQuantity = Root.orderedQuantity
                    OrderTemplate.ShareConversionType = Root.ShareConversionType
                    OrderTemplate.SyncOrderedQuantity()
                End If

                ApplyGUIDOverride(OrderTemplate)

                ' Unlike the other paths, which only set PermissionRequestType, this one attaches
                ' a permission request before placing.
                OrderTemplate.RequestPermission(New Security.PermissionRequest(e.Permission_Request_Type))
                e.garleDor.Order.PlaceOrder(OrderTemplate)
        End Select

        ' Reached by every directive that does not return early, including the
        ' Adjust_Order_Leg_Only path, which places nothing.
        r.Add(New StrategyUtilityItemStatus(True))
        Return r
    End Function

    ''' <summary>
    ''' Used for both the template and an adjusted leg. The input quantity is set first; when the
    ''' conversion type is Shares, MarketMath.ConvertShares recomputes it from the quote, the basis,
    ''' the rounding mode and the digits, and that result replaces it.
    ''' </summary>
    Private Shared Sub Shares_Convert(e As Buy_Manager_SimpleInput, q As Abstracts.Quote, OrderTemplate As Abstracts.Order)
        If e.Apply_Quantity Then
            OrderTemplate.orderedQuantity = e.orderedQuantity
            If e.Conversion_Type = Abstracts.MarketMath.EnumShareConversionType.Shares Then
                OrderTemplate.orderedQuantity = Abstracts.MarketMath.ConvertShares(q, e.Convert_Using, e.orderedQuantity, e.Conversion_Type, e.Rounding, e.Rounding_Digits)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Limit and stop are rounded independently, each with its own mode; None leaves a price as it
    ''' is.
    ''' </summary>
    Private Sub RoundPricePerMinTickWithConversion(OrderTemplate As Abstracts.Order, e As Buy_Manager_SimpleInput, q As Abstracts.Quote)
        If e.Limit_Price_Rounding <> Buy_Manager_SimpleInput.enumPrice_Rounding.None Then
            OrderTemplate.limitPrice = RoundPricePerMinTick(OrderTemplate.limitPrice, e.Limit_Price_Rounding, q)
        End If

        If e.Stop_Price_Rounding <> Buy_Manager_SimpleInput.enumPrice_Rounding.None Then
            OrderTemplate.stopPrice = RoundPricePerMinTick(OrderTemplate.stopPrice, e.Stop_Price_Rounding, q)
        End If
    End Sub

    ''' <summary>
    ''' Snaps a price to a multiple of the quote's minimum tick. With MinTick 0.05 and price 10.12,
    ''' 10.12/0.05 is 202.4, so rounding up gives 203 ticks (10.15) and rounding down gives 202
    ''' ticks (10.10); a zero price stays zero.
    ''' </summary>
    Private Function RoundPricePerMinTick(Price As Single, enum_type As Buy_Manager_SimpleInput.enumPrice_Rounding, ByVal q As Abstracts.Quote) As Single
        Dim MinTick As Decimal = q.MinTick

        Select Case enum_type
            Case Buy_Manager_SimpleInput.enumPrice_Rounding.Round_Up_To_Nearest_Tick
                Return Math.Ceiling(Price / CSng(MinTick)) * MinTick
            Case Buy_Manager_SimpleInput.enumPrice_Rounding.Round_Down_To_Nearest_Tick
                Return Math.Floor(Price / CSng(MinTick)) * MinTick
            Case Else
                Return Price
        End Select

    End Function

    ''' <summary>
    ''' Fills in the order ID that a modify request targets, using the history entry chosen by
    ''' GetSourceOrder.
    ''' </summary>
    Private Sub AssociatedOrderGetSource(OrderTemplate As Abstracts.Order, e As Buy_Manager_SimpleInput, Root As Abstracts.Order)
        Dim order = GetSourceOrder(e, Root)

        If order Is Nothing Then
            OrderTemplate.orderId = Nothing ' reset Order ID as modifying 
            OrderTemplate.Errors.Add("Can't modify order because not source order exist.")
            Return
        End If

        ' Reusing the source order's ID is what makes the placement a replacement rather than a
        ' new order.
        OrderTemplate.orderId = order.orderId ' set Order ID to modify

    End Sub

    ''' <summary>
    ''' Applies the instance-level overrides. It is called on the built template and again after a
    ''' file template is loaded, so the overrides also win over file contents.
    ''' </summary>
    Private Sub ApplyGUIDOverride(OrderTemplate As Abstracts.Order)
        If Me.GUIDOverride <> Nothing Then
            OrderTemplate.ItemGUID = Me.GUIDOverride
        End If

        If Me.LimitPrice > 0 Then
            OrderTemplate.limitPrice = Me.LimitPrice
            OrderTemplate.priceType = Abstracts.OrderBase.EnumPriceType.limit
        End If
    End Sub

    ''' <summary>
    ''' Returns the last open entering-trade entry in the root's history, optionally narrowed to
    ''' short or long entries; LastOrDefault yields Nothing when none matches, and other
    ''' Order_Source values also return Nothing.
    ''' </summary>
    Public Function GetSourceOrder(ByVal e As Buy_Manager_SimpleInput, Root As Abstracts.Order) As Abstracts.OrderHistoryReference
        Select Case e.Order_Source
            Case Buy_Manager_SimpleInput.EnumOrderSource.Historical_Last_Open_Entering_Trade
                Return (From m As Abstracts.OrderHistoryReference In Root.OrderHistory Where m.IsEnteringTrade AndAlso m.orderStatus = Abstracts.OrderBase.EnumOrderStatus.Open).LastOrDefault
            Case Buy_Manager_SimpleInput.EnumOrderSource.Historical_Last_Open_Short_Entering_Trade
                Return (From m As Abstracts.OrderHistoryReference In Root.OrderHistory Where m.IsEnteringTrade AndAlso m.IsSoldShort AndAlso m.orderStatus = Abstracts.OrderBase.EnumOrderStatus.Open).LastOrDefault
            Case Buy_Manager_SimpleInput.EnumOrderSource.Historical_Last_Open_LONG_Entering_Trade
                Return (From m As Abstracts.OrderHistoryReference In Root.OrderHistory Where m.IsEnteringTrade AndAlso Not m.IsSoldShort AndAlso m.orderStatus = Abstracts.OrderBase.EnumOrderStatus.Open).LastOrDefault
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Works in three stages: choose a base price from Price_Type, compute an ATR when offsets are
    ''' in ATR units, then apply offsets and keep the prices that fit the execution type. On error
    ''' it writes to r and returns early, leaving the template's prices at the zeros GetData set.
    ''' </summary>
    Private Sub CalculateLimitPrice(ByVal OrderTemplate As Abstracts.Order, e As Buy_Manager_SimpleInput, r As StrategyUtilityOutput, q As Abstracts.Quote, Root As Abstracts.Order)
        Dim List = e


        Dim BasePrice As Single
        Dim ATR_Value As Decimal
        Dim InvertMathWhenShortValue As Integer

        Select Case List.Price_Type
            Case Buy_Manager_SimpleInput.EnumEntryType.Order_At_Ask
                BasePrice = q.ask
            Case Buy_Manager_SimpleInput.EnumEntryType.Order_At_Bid
                BasePrice = q.bid
            Case Buy_Manager_SimpleInput.EnumEntryType.Order_At_Last
                BasePrice = q.lastTrade
            ' Leg-based bases overwrite Execution_Type on the input object itself, so this choice
            ' replaces the caller's execution type for the rest of the call.
            Case Buy_Manager_SimpleInput.EnumEntryType.Associated_Order_Leg_Limit
                BasePrice = e.AssociatedOrderInfo.AssociatedOrder.limitPrice
                e.Execution_Type = Buy_Manager_SimpleInput.EnumLimitSTOPType.Limit

                If BasePrice = 0 Then
                    r.Errors.Add("Limit price is not set. Check Order Leg.")
                    Return
                End If

            Case Buy_Manager_SimpleInput.EnumEntryType.Associated_Order_Leg_STOP
                BasePrice = e.AssociatedOrderInfo.AssociatedOrder.stopPrice
                e.Execution_Type = Buy_Manager_SimpleInput.EnumLimitSTOPType.Stop

                If BasePrice = 0 Then
                    r.Errors.Add("Stop price is not set. Check Order Leg.")
                    Return
                End If
            ' Execution becomes stop-limit; the leg's prices are reapplied unchanged by the
            ' override block further down.
            Case Buy_Manager_SimpleInput.EnumEntryType.Associated_Order_Leg_Apply_Limit_and_Stop_Override
                e.Execution_Type = Buy_Manager_SimpleInput.EnumLimitSTOPType.Stop_Limit
                BasePrice = e.AssociatedOrderInfo.AssociatedOrder.limitPrice
            Case Buy_Manager_SimpleInput.EnumEntryType.Order_At_Zero
                BasePrice = 0
            Case Buy_Manager_SimpleInput.EnumEntryType.Order_Relative_to_Candle
                ' Candle_Index counts back from the newest bar: with 100 bars, index 0 reads
                ' element 99 and index 2 reads element 97. An index past the start yields Nothing,
                ' hence a zero base, which is reported as an error.
                Dim d = e.garleDor.Data.OHLC(List)

                If d IsNot Nothing AndAlso d.Data.Any Then
                    Dim Value = d.Data.ElementAtOrDefault(d.Data.Count - 1 - List.Candle_Index)?.GetPricePointValue(List.Candle_Price_Source)

                    BasePrice = Value.GetValueOrDefault()
                    If BasePrice = 0 Then
                        r.Errors.Add("Limit price can't be set right now.")
                        Return
                    End If
                Else
                    r.Errors.Add("Historical data is not ready or none exist.")
                    Return
                End If

            Case Buy_Manager_SimpleInput.EnumEntryType.Order_At_Midpoint
                BasePrice = q.GetPriceFromPriceType(Abstracts.CommonShared.EnumQuotePriceType.Midpoint)
            Case Buy_Manager_SimpleInput.EnumEntryType.Order_At_Midpoint_If_Last_is_Outside_Spread
                BasePrice = q.GetPriceFromPriceType(Abstracts.CommonShared.EnumQuotePriceType.Midpoint_If_Last_is_Outside_Spread)
            Case Buy_Manager_SimpleInput.EnumEntryType.Order_At_Last_Entry_Executed_Per_Associated_Order
                ' Uses the executed price of the most recent fully filled entering trade in the
                ' root's history.
                Dim Order = (From m As Abstracts.OrderHistoryReference In Root.OrderHistory Where m.IsEnteringTrade AndAlso m.IsCompletelyFilled).LastOrDefault

                If Order Is Nothing Then
                    r.Errors.Add("Entry order doesn't not exist or not fully executed.")
                    Return
                End If

                BasePrice = Order.executedPrice

            Case Buy_Manager_SimpleInput.EnumEntryType.Order_At_Last_Exiting_Executed_Per_Associated_Order
                Dim Order = (From m As Abstracts.OrderHistoryReference In Root.OrderHistory Where m.IsExitingTrade AndAlso m.IsCompletelyFilled).LastOrDefault

                If Order Is Nothing Then
                    r.Errors.Add("Entry order doesn't not exist or not fully executed.")
                    Return
                End If

                BasePrice = Order.executedPrice

            Case Buy_Manager_SimpleInput.EnumEntryType.Order_At_Current_Position_With_Same_Symbol_Avg_Price
                ' Looks up the position for the quote's symbol in the root order's account and
                ' uses its average price paid.
                Dim Position = e.garleDor.Order.GetAccountPositionsPerAccountID(Root.accountID).FirstOrDefault(Function(aa) Abstracts.CommonShared.StringEquals(aa.symbol, q.symbol))

                If Position Is Nothing Then
                    r.Errors.Add($"Account position doesn't not exist for symbol '{q?.symbol}'.")
                    Return
                End If

                BasePrice = Position.PricePaid
            ' Long legs use the bid and short legs the ask; the next case is the mirror image.
            Case Buy_Manager_SimpleInput.EnumEntryType.Order_At_BID_If_Long_Else_Ask
                If e.AssociatedOrderInfo.AssociatedOrder.IsSoldShort Then ' Invert
                    BasePrice = q.ask
                Else
                    BasePrice = q.bid
                End If
            Case Buy_Manager_SimpleInput.EnumEntryType.Order_At_BID_If_Short_Else_Ask
                If e.AssociatedOrderInfo.AssociatedOrder.IsSoldShort Then ' Invert
                    BasePrice = q.bid
                Else
                    BasePrice = q.ask
                End If
            Case 8
            Case 9
            Case 12

        End Select

        ' Needs at least Selection_Shift + Selection_Window_Size bars, so a shift of 1 and a
        ' window of 14 need 15. The averaged ATR is then clamped between ATR_Minimum and
        ' ATR_Maximum. For other units ATR_Value stays zero.
        If e.Offset_Unit = Enums.EnumAmountUnitAdvanced.ATR Then
            Dim d = e.garleDor.Data.OHLC(e)

            If d IsNot Nothing AndAlso d.IsDataReady AndAlso d.Data.Count >= e.Selection_Shift + e.Selection_Window_Size Then
                Dim SelectedATRInput = DataHelper.GetSelectionData(e, d, d.Data.Count - 1)
                ATR_Value = DataHelper.CalcAverage(DataHelper.GetATRValues(e.ATR_Source_Type, SelectedATRInput, False), e.ATR_Average_Type)
                ATR_Value = DataHelper.Constrain(ATR_Value, e.ATR_Minimum, e.ATR_Maximum, False)

            Else
                r.Errors.Add("Data is not ready to calculate ATR for limit price offset.")
                Return
            End If

        End If

        ' With Auto_Invert_Offset set, every offset passed below has its sign flipped for short
        ' orders.
        If e.Auto_Invert_Offset Then
            InvertMathWhenShortValue = If(OrderTemplate.IsSoldShort, -1, 1)
        Else
            InvertMathWhenShortValue = 1
        End If


        ' Both prices start from the same base: the stop uses Stop_Offset and the limit uses
        ' Offset_Value, in the same unit.
        OrderTemplate.stopPrice = BasePrice + DataHelper.GetOffsetPriceAdvanced(BasePrice, e.Stop_Offset * InvertMathWhenShortValue, e.Offset_Unit, q, ATR_Value)
        OrderTemplate.limitPrice = BasePrice + DataHelper.GetOffsetPriceAdvanced(BasePrice, e.Offset_Value * InvertMathWhenShortValue, e.Offset_Unit, q, ATR_Value)


        ' Limit and Stop types zero out the price they do not use. Stop_Limit keeps both, and with
        ' Relative_To_Stop_Price the limit is derived again by applying Offset_Value to the stop
        ' just computed instead of to the base.
        Select Case e.Execution_Type
            Case Buy_Manager_SimpleInput.EnumLimitSTOPType.Limit
                OrderTemplate.stopPrice = 0
                OrderTemplate.priceType = Abstracts.OrderBase.EnumPriceType.Limit
            Case Buy_Manager_SimpleInput.EnumLimitSTOPType.Stop
                OrderTemplate.limitPrice = 0
                OrderTemplate.priceType = Abstracts.OrderBase.EnumPriceType.STOP
            Case Buy_Manager_SimpleInput.EnumLimitSTOPType.Stop_Limit
                OrderTemplate.priceType = Abstracts.OrderBase.EnumPriceType.Stop_Limit

                Select Case e.Limit_Offset_Type
                    Case Buy_Manager_SimpleInput.LimitOffsetType.Relative_To_Price_Source

                    Case Buy_Manager_SimpleInput.LimitOffsetType.Relative_To_Stop_Price 'limit = stop + limit
                        OrderTemplate.limitPrice = OrderTemplate.stopPrice + DataHelper.GetOffsetPriceAdvanced(OrderTemplate.stopPrice, e.Offset_Value * InvertMathWhenShortValue, e.Offset_Unit, q, ATR_Value)
                End Select
        End Select


        ' Runs after the offsets, so for this Price_Type the leg's own limit and stop are used
        ' unchanged.
        Select Case e.Price_Type
            Case Buy_Manager_SimpleInput.EnumEntryType.Associated_Order_Leg_Apply_Limit_and_Stop_Override
                OrderTemplate.priceType = Abstracts.OrderBase.EnumPriceType.Stop_Limit
                OrderTemplate.limitPrice = e.AssociatedOrderInfo.AssociatedOrder.limitPrice
                OrderTemplate.stopPrice = e.AssociatedOrderInfo.AssociatedOrder.stopPrice

        End Select

        ' Builds a bound from another quote price plus its own offset; when CompareValues(limit,
        ' operator, bound) holds, the limit is replaced by the bound. Only the limit is
        ' constrained, never the stop.
        If e.Apply_Contraint Then
            Dim RefPrice = q.GetPriceFromPriceType(e.Constraint_Price_Source)
            Dim LimitPrice = RefPrice + DataHelper.GetOffsetPriceAdvanced(RefPrice, e.Constraint_Offset_Value * InvertMathWhenShortValue, e.Constraint_Offset_Unit, q, ATR_Value)

            If Abstracts.CommonShared.CompareValues(OrderTemplate.limitPrice, e.Constraint_Operator, LimitPrice) Then
                OrderTemplate.limitPrice = LimitPrice
            End If
        End If
    End Sub

    ''' <summary>
    ''' All-or-none is set only when enabled and the ordered quantity reaches All_Or_None_Helper:
    ''' with a helper of 500 it applies to 500 or 1000 shares but not to 300. It is never cleared
    ''' here, so a flag copied from the leg stays set.
    ''' </summary>
    Private Shared Sub AllOrNoneORMINIMUM(e As Buy_Manager_SimpleInput, OrderTemplate As Abstracts.Order)
        If e.All_Or_None AndAlso e.All_Or_None_Helper <= OrderTemplate.orderedQuantity Then
            OrderTemplate.allOrNone = True
        End If
    End Sub

End Class
