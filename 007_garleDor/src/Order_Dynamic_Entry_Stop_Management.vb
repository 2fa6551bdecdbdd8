' Reprices an entry order to a limit near the live quote, builds or reuses a reverse-side stop leg
' priced from historical candles, and can then constrain the entry-to-stop gap and resize both
' legs by risk. GetData is the entry point: it checks the input, the quote and the associated
' order, then calls the one-order DoStopSetup for the entry limit and the two-order DoStopSetup
' for the stop price, using GetCriticalPoint in the critical-point modes. After that it calls
' DoRelativePrice and DoQtyRisk. Both read the limit and stop prices written earlier, so this call
' order matters. Session values carry the first-seen quantity and the stop's identifier across
' runs. Errors build up on the returned output, and a success status is added only when none were
' recorded.
Imports garleDor.Addin
Imports garleDor.Data
Imports garleDor.Abstracts
<Serializable()>
Public NotInheritable Class Order_Dynamic_Entry_Stop_Management
    Inherits StrategyUtilityBase
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Describes the add-in to the host with its identity, its utility-strategy type and its
    ''' display text; each read builds a new instance.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo() As Addin.AddinClassInfo
        Get
            Return New Addin.AddinClassInfo With {.UniqueGUID = "AD3D8474-C9B3-44EF-B20A-5D784E05A7C9", .AddinType = Addin.AddinClassInfo.EnumAddinType.UtilityStrategy,
.Title = "[i] Order Dynamic Entry / Stop System",
.Description = "Adjust entry order, creates synthetic stop and manages entry and stop according to user's settings.",
.QuickInfoURL = "http://www.vendor.example/DataWarehouse/Help/Manual/05_Working_With_garleDor/_Strategies/Strategy_Reference/Strategy_Utility/20_Dynamic_Entry_Stop_Management.htm",
.Version = 1,
.Released = #06/06/2016#}
        End Get
    End Property
    ''' <summary>
    ''' Returns an output that holds either accumulated errors or a True run status; several
    ''' failures return early, before any order is modified.
    ''' </summary>
    Public Function GetData(e As Order_Dynamic_Entry_Stop_ManagementInput) As Addin.StrategyUtilityOutput
        Dim LReturnItem As New Addin.StrategyUtilityOutput
        ' When the input reports no errors of its own, a generic message is added so an invalid
        ' input never returns without an error.
        If Not e.IsValid Then
            LReturnItem.Errors.Clear()
            LReturnItem.Errors.Add(e.Errors)
            If Not LReturnItem.Errors.HasErrors Then LReturnItem.Errors.Add("Check input")
            Return LReturnItem
        End If
        ' The quote must be ready because every price below is derived from it.
        Dim LQuote = e.garleDor.Data.Quote(e.Symbol)
        If Not LQuote.IsDataReady Then
            LReturnItem.Errors.Add("Quote not Ready input")
            Return LReturnItem
        End If
        Dim InputOrder As Abstracts.Order = e.AssociatedOrderInfo.AssociatedOrder
        If InputOrder Is Nothing Then
            LReturnItem.Errors.Add("can't capture main entry order leg")
            Return LReturnItem
        End If
        ' A stored value of 0 means unset, so the quantity is captured once; later runs keep the
        ' first value even after DoQtyRisk rewrites orderedQuantity. For example, if 300 is stored
        ' and a run resizes the order to 150, the next run still values risk at 300.
        If e.Session("OrignalQuantity", 0) = 0 Then
            e.Session("OrignalQuantity", Nothing) = InputOrder.orderedQuantity
        End If
        Dim OriginalQty As Single = CSng(e.Session("OrignalQuantity", Nothing))
        Dim RunStatus = New StrategyUtilityItemStatus(True)
        ' The StopKey session value becomes the ItemGUID of a newly built stop, and in
        ' Create_New_Stop mode it is the key used to find that stop again.
        Dim StopSession_Key As String = CStr(e.Session("StopKey", Nothing))
        Dim FirstRun As Boolean = e.Session("FirstTime", True)
        ' The entry limit is set before the stop stage because DoRelativePrice and DoQtyRisk
        ' compare the stop against it.
        If e.Apply_Entry_Leg_Settings Then
            DoStopSetup(InputOrder, e, LReturnItem, LQuote)
        End If
        ' Any error from entry pricing ends the run before a stop is created or changed.
        If LReturnItem.Errors.HasErrors Then Return LReturnItem
        If e.Apply_Stop_Leg_Settings Then
            Dim ExistingAssociatedStop As Abstracts.Order = Nothing
            Dim StopExists As Boolean
            Dim RootOrder As Abstracts.Order = Nothing
            ' Chooses where to look for an existing stop: among the root order's children, or
            ' among the entry's children by session key.
            Select Case e.Application_Behavior
                Case Order_Dynamic_Entry_Stop_ManagementInput.EnumStopApplicationBehavior.Adjust_First_Stop_Found_Or_Create_New_Stop
                    RootOrder = e.garleDor.Order.GetAssociatedRootOrder(e.AssociatedOrderInfo)
                    If RootOrder IsNot Nothing Then
                        ' The first linked stop under the root is reused; its relative price leg
                        ' type is cleared and it is unlinked before being repriced.
                        ExistingAssociatedStop = RootOrder.Orders.FirstOrDefault(Function(x) x.OrderPointType = Order.EnumOrderPointType.Linked_Stop_Order)
                        If ExistingAssociatedStop IsNot Nothing Then
                            ExistingAssociatedStop.RelativePriceLegType = OrderBase.EnumRelativePriceLegType.None
                            ExistingAssociatedStop.IsLinked = False
                        End If
                    End If
                Case Order_Dynamic_Entry_Stop_ManagementInput.EnumStopApplicationBehavior.Create_New_Stop
                    ' Matches the child whose ItemGUID equals the session key stored for a stop
                    ' built on an earlier run.
                    ExistingAssociatedStop = InputOrder.Orders.FirstOrDefault(Function(x) x.ItemGUID = StopSession_Key)
            End Select
            ' StopExists holds True here exactly when nothing was found, so in the branch below
            ' the entry order is always copied.
            StopExists = ExistingAssociatedStop Is Nothing
            If ExistingAssociatedStop Is Nothing Then
                If StopExists Then
                    ' The new stop starts as a copy of the entry order. It is then stripped of
                    ' alerts, conditions, session, child orders and symbol selector, and reset.
                    ExistingAssociatedStop = InputOrder.Copy
                End If
                With ExistingAssociatedStop
                    .DropAlerts()
                    .DropPriceConditions()
                    .DropCustomTriggerInfo()
                    .DropSession()
                    ' Leg conditions are kept unless Drop_All_Strategies is set.
                    If e.Drop_All_Strategies Then .DropLegConditions()
                    .Reset()
                    ' Tagging the stop with the session key lets Create_New_Stop mode locate it on
                    ' the next run.
                    .ItemGUID = StopSession_Key
                    .OrderPointType = Order.EnumOrderPointType.Linked_Stop_Order
                    ' The stop takes the reverse of the entry's action so that it closes the
                    ' position the entry opens.
                    .orderAction = OrderBase.GetReverseActionType(InputOrder.orderAction)
                    .Orders.Clear()
                    .DropSymbolsSelector()
                    ' Prices are zeroed and the type is set to Stop; the two-order DoStopSetup
                    ' writes the real stop price.
                    .limitPrice = 0D
                    .stopPrice = 0D
                    .priceType = OrderBase.EnumPriceType.Stop
                    .RelativePriceLegType = OrderBase.EnumRelativePriceLegType.None
                    .IsLinked = False
                End With
                Select Case e.Application_Behavior
                    Case Order_Dynamic_Entry_Stop_ManagementInput.EnumStopApplicationBehavior.Adjust_First_Stop_Found_Or_Create_New_Stop
                        ' Adjust mode needs a root order to attach the stop to; without one the
                        ' new stop is discarded and an error is returned.
                        If RootOrder Is Nothing Then
                            LReturnItem.Errors.Add("can't capture root order")
                            Return LReturnItem
                        End If
                        ' Adjust mode attaches a new stop under the root order, beside the entry.
                        RootOrder.Add(ExistingAssociatedStop)
                    Case Order_Dynamic_Entry_Stop_ManagementInput.EnumStopApplicationBehavior.Create_New_Stop
                        ' Create mode nests the new stop as a child of the entry order.
                        InputOrder.Add(ExistingAssociatedStop)
                End Select
            End If
            ' Computes the stop price from history and attaches or updates its trigger condition.
            DoStopSetup(ExistingAssociatedStop, InputOrder, e, LReturnItem, LQuote)
            ' Constraints run only when the entry limit was set in this run and no error has
            ' occurred so far, because both constraints need nonzero entry and stop prices.
            If e.Apply_Entry_Leg_Settings AndAlso Not LReturnItem.Errors.HasErrors Then
                If e.Apply_Relative_Price_Constraints Then
                    DoRelativePrice(ExistingAssociatedStop, InputOrder, e, LReturnItem, LQuote)
                End If
                If e.Apply_Quantity_Risk_Constraints Then
                    DoQtyRisk(ExistingAssociatedStop, InputOrder, e, LReturnItem, LQuote, OriginalQty)
                End If
            End If
            ' This runs after the constraints, so the condition receives any stopPrice adjusted by
            ' DoRelativePrice. The order itself then becomes a market order with zero prices,
            ' leaving the condition to hold the trigger level.
            If ExistingAssociatedStop.PriceConditions.Any Then

                ExistingAssociatedStop.PriceConditions(0).Value1 = CStr(ExistingAssociatedStop.stopPrice)
                ExistingAssociatedStop.priceType = OrderBase.EnumPriceType.Market
                ExistingAssociatedStop.stopPrice = 0D
                ExistingAssociatedStop.limitPrice = 0D
            End If
        End If
        ' Conversion to market happens last because the constraints above read the entry's
        ' limitPrice.
        If e.Apply_Entry_Leg_Settings AndAlso Not LReturnItem.Errors.HasErrors Then
            If e.Convert_To_Market_Order AndAlso InputOrder IsNot Nothing Then
                InputOrder.priceType = Abstracts.OrderBase.EnumPriceType.Market
                InputOrder.stopPrice = 0D
                InputOrder.limitPrice = 0D
            End If
        End If

        ' A True status is added only when no step recorded an error.
        If Not LReturnItem.Errors.HasErrors Then
            RunStatus.Value = True
            LReturnItem.Add(RunStatus)
        End If
        Return LReturnItem
    End Function

    ''' <summary>
    ''' Sets the entry leg to a limit at the quote side chosen by Entry_Type plus the entry offset.
    ''' For example, with a bid of 10.00 and an offset that resolves to 0.05, Limit_At_Bid gives
    ''' 10.05. An Entry_Type not listed leaves the base price at 0.
    ''' </summary>
    Private Sub DoStopSetup(A As Abstracts.Order, e As Order_Dynamic_Entry_Stop_ManagementInput, ReturnItem As Addin.StrategyUtilityOutput, Quote As Abstracts.Quote)

        Dim LStopPrice As Single
        Select Case e.Entry_Type
            Case Order_Dynamic_Entry_Stop_ManagementInput.EnumEntryType.Limit_At_Ask
                LStopPrice = CSng(Quote.ask)
            Case Order_Dynamic_Entry_Stop_ManagementInput.EnumEntryType.Limit_At_Bid
                LStopPrice = CSng(Quote.bid)
            Case Order_Dynamic_Entry_Stop_ManagementInput.EnumEntryType.Limit_At_Last
                LStopPrice = CSng(Quote.lastTrade)
            Case Order_Dynamic_Entry_Stop_ManagementInput.EnumEntryType.Limit_At_Midpoint
                LStopPrice = CSng(Quote.GetPriceFromPriceType(CommonShared.EnumQuotePriceType.Midpoint))
            Case Order_Dynamic_Entry_Stop_ManagementInput.EnumEntryType.Limit_At_Midpoint_If_Last_is_Outside_Spread
                LStopPrice = CSng(Quote.GetPriceFromPriceType(CommonShared.EnumQuotePriceType.Midpoint_If_Last_is_Outside_Spread))
        End Select

        ' GetOffsetPrice returns an amount in price terms, which is added to the base price.
        A.limitPrice = LStopPrice + CSng(Abstracts.MarketMath.GetOffsetPrice(LStopPrice, e.Entry_Offset_Value, e.Entry_Price_Offset_Unit, Quote))
        A.stopPrice = 0D
        A.priceType = Abstracts.OrderBase.EnumPriceType.Limit
    End Sub
    ''' <summary>
    ''' Prices the stop leg A from historical candles and sets its trigger. B is the entry order,
    ''' and only its short flag is read.
    ''' </summary>
    Private Sub DoStopSetup(A As Abstracts.Order, B As Abstracts.Order, e As Order_Dynamic_Entry_Stop_ManagementInput, ReturnItem As Addin.StrategyUtilityOutput, Quote As Abstracts.Quote)
        Dim StopSearchHistoricalDataPointChain = e.garleDor.Data.OHLC(e)
        Dim StopSearchCandleCount = StopSearchHistoricalDataPointChain.Data.Count
        ' The selection needs Selection_Window_Size plus Selection_Shift candles; for example, a
        ' window of 10 and a shift of 2 require at least 12.
        If StopSearchHistoricalDataPointChain.Data.Count < e.Selection_Window_Size + e.Selection_Shift Then
            ReturnItem.Errors.Add("Not enough historical data for Symbol : " & e.Symbol)
            Return
        End If
        Dim Stop_Price As Single
        Dim Stop_List As List(Of Decimal)
        Select Case e.Stop_Type
            Case Order_Dynamic_Entry_Stop_ManagementInput.EnumStopType.Last_Critical_Point_Below_Current_Price, Order_Dynamic_Entry_Stop_ManagementInput.EnumStopType.Last_Critical_Point_Above_Current_Price
                Stop_Price = GetCriticalPoint(StopSearchHistoricalDataPointChain, e, Quote)
            Case Order_Dynamic_Entry_Stop_ManagementInput.EnumStopType.Last_Lowest_Point_in_x_Candles, Order_Dynamic_Entry_Stop_ManagementInput.EnumStopType.Last_Highest_Point_in_x_Candles, Order_Dynamic_Entry_Stop_ManagementInput.EnumStopType.Last_Mid_Point_in_x_Candles
                ' Last modes skip to the end and then step back by the shift. With 50 candles, a
                ' window of 10 and a shift of 2, this skips 38 and takes indexes 38 to 47, so the
                ' newest 2 candles are left out.
                Stop_List = (From o In StopSearchHistoricalDataPointChain.Data.Skip(StopSearchCandleCount - (e.Selection_Window_Size + e.Selection_Shift)).Take(e.Selection_Window_Size) Select CDec(o.GetPricePointValue(e.Candle_Price_Type))).ToList
            Case Order_Dynamic_Entry_Stop_ManagementInput.EnumStopType.First_Lowest_Point_in_x_Candles, Order_Dynamic_Entry_Stop_ManagementInput.EnumStopType.First_Highest_Point_in_x_Candles, Order_Dynamic_Entry_Stop_ManagementInput.EnumStopType.First_Mid_Point_in_x_Candles
                ' First modes take the first window-plus-shift candles from the start of the
                ' series.
                Stop_List = (From o In StopSearchHistoricalDataPointChain.Data.Take(e.Selection_Window_Size + e.Selection_Shift) Select CDec(o.GetPricePointValue(e.Candle_Price_Type))).ToList
        End Select
        Select Case e.Stop_Type
            Case Order_Dynamic_Entry_Stop_ManagementInput.EnumStopType.Last_Highest_Point_in_x_Candles, Order_Dynamic_Entry_Stop_ManagementInput.EnumStopType.First_Highest_Point_in_x_Candles
                ' The stop is the highest, the lowest or the average of the selected candle
                ' prices, depending on Stop_Type.
                Stop_Price = CSng(Stop_List.Max)
            Case Order_Dynamic_Entry_Stop_ManagementInput.EnumStopType.Last_Lowest_Point_in_x_Candles, Order_Dynamic_Entry_Stop_ManagementInput.EnumStopType.First_Lowest_Point_in_x_Candles
                Stop_Price = CSng(Stop_List.Min)
            Case Order_Dynamic_Entry_Stop_ManagementInput.EnumStopType.Last_Mid_Point_in_x_Candles, Order_Dynamic_Entry_Stop_ManagementInput.EnumStopType.First_Mid_Point_in_x_Candles
                Stop_Price = CSng(Stop_List.Average)
        End Select
        ' A non-positive price means that no critical point was found (0), that too little data
        ' was available (-1), or that the candles held no usable prices.
        If Stop_Price <= 0 Then
            ReturnItem.Errors.Add("Stop price can't be set yet.")
            Return
        End If
        ' The stop offset is added to the base stop price in the same way as the entry offset.
        A.stopPrice = Stop_Price + CSng(Abstracts.MarketMath.GetOffsetPrice(Stop_Price, e.Stop_Offset_Value, e.Stop_Price_Offset_Unit, Quote))
        ' An existing price condition is updated in place; otherwise a new trigger is built.
        If A.PriceConditions.Any Then
            A.PriceConditions(0).Value1 = CStr(A.stopPrice)
        Else
            Dim NewType As Abstracts.OrderBase.EnumTriggerType
            ' A short position's stop triggers when the chosen quote price rises above the stop; a
            ' long position's stop triggers when it falls below.
            If e.AssociatedOrderInfo.AssociatedOrder.IsSoldShort Then
                Select Case e.Stop_Trigger
                    Case CommonShared.EnumQuotePriceType.Ask
                        NewType = OrderBase.EnumTriggerType.Above_Ask
                    Case CommonShared.EnumQuotePriceType.Bid
                        NewType = OrderBase.EnumTriggerType.Above_Bid
                    Case CommonShared.EnumQuotePriceType.Last
                        NewType = OrderBase.EnumTriggerType.Above_Last
                    Case CommonShared.EnumQuotePriceType.Midpoint
                        NewType = OrderBase.EnumTriggerType.Above_Midpoint
                End Select
            Else
                Select Case e.Stop_Trigger
                    Case CommonShared.EnumQuotePriceType.Ask
                        NewType = OrderBase.EnumTriggerType.Below_Ask
                    Case CommonShared.EnumQuotePriceType.Bid
                        NewType = OrderBase.EnumTriggerType.Below_Bid
                    Case CommonShared.EnumQuotePriceType.Last
                        NewType = OrderBase.EnumTriggerType.Below_Last
                    Case CommonShared.EnumQuotePriceType.Midpoint
                        NewType = OrderBase.EnumTriggerType.Below_Midpoint
                End Select
            End If
            ' Attaches the trigger at the final stopPrice.
            Abstracts.Order.AttachTriggerConditionsBase(A, NewType, Quote, A.stopPrice, B.IsSoldShort)
        End If
    End Sub
    ''' <summary>
    ''' Clamps either the entry limit, with the stop held fixed, or the stop, with the entry held
    ''' fixed, so that their distance lies between the minimum and maximum offsets.
    ''' </summary>
    Private Sub DoRelativePrice(StopOrder As Abstracts.Order, EntryOrder As Abstracts.Order, ip As Order_Dynamic_Entry_Stop_ManagementInput, Result As Addin.StrategyUtilityOutput, Quote As Abstracts.Quote)
        ' When both bounds are 0, no constraint applies and nothing is changed.
        If ip.Minimum_Relative_Price = 0.0 AndAlso ip.Maximum_Relative_Price = 0.0 Then Return
        If EntryOrder.limitPrice = 0D OrElse StopOrder.stopPrice = 0D Then
            Result.Errors.Add("Entry or Stop price equals zero")
            Return
        End If
        Dim LPrice As Decimal
        Dim lf As Single
        Dim isShort As Boolean = EntryOrder.IsSoldShort
        Select Case ip.Relative_Price_Constraint_Type
            ' Example, long: stop 9.50 with offsets of 0.20 and 0.60 clamps the limit to between
            ' 9.70 and 10.10, so a limit of 10.30 becomes 10.10. For a short position the band
            ' mirrors below the stop.
            Case Order_Dynamic_Entry_Stop_ManagementInput.EnumRelativePriceConstraintsType.Lock_Stop
                lf = CSng(StopOrder.stopPrice)
                If ip.Minimum_Relative_Price <> 0.0 Then
                    'Limit must be at least ip.Minimum_Relative_Price greater than stop
                    LPrice = Abstracts.MarketMath.GetOffsetPrice(lf, ip.Minimum_Relative_Price, ip.Relative_Price_Unit, Quote)
                    ' The sign flips for a short position, so the bound is placed below the stop
                    ' instead of above it.
                    LPrice = StopOrder.stopPrice + (LPrice * If(isShort, -1, 1))
                    If isShort Then
                        EntryOrder.limitPrice = Math.Min(LPrice, EntryOrder.limitPrice)
                    Else
                        EntryOrder.limitPrice = Math.Max(LPrice, EntryOrder.limitPrice)
                    End If
                End If
                If ip.Maximum_Relative_Price > 0.0 Then
                    LPrice = Abstracts.MarketMath.GetOffsetPrice(lf, ip.Maximum_Relative_Price, ip.Relative_Price_Unit, Quote)
                    LPrice = StopOrder.stopPrice + (LPrice * If(isShort, -1, 1))
                    If isShort Then
                        EntryOrder.limitPrice = Math.Max(LPrice, EntryOrder.limitPrice)
                    Else
                        EntryOrder.limitPrice = Math.Min(LPrice, EntryOrder.limitPrice)
                    End If
                End If
            ' Example, long: limit 10.00 with offsets of 0.20 and 0.60 clamps the stop to between
            ' 9.40 and 9.80, so a stop of 9.90 becomes 9.80. For a short position the band mirrors
            ' above the limit.
            Case Order_Dynamic_Entry_Stop_ManagementInput.EnumRelativePriceConstraintsType.Lock_Entry
                lf = CSng(EntryOrder.limitPrice)
                If ip.Minimum_Relative_Price <> 0.0 Then
                    'Stop must be at least ip.Minimum_Relative_Price less than limit
                    LPrice = Abstracts.MarketMath.GetOffsetPrice(lf, ip.Minimum_Relative_Price, ip.Relative_Price_Unit, Quote)
                    LPrice = EntryOrder.limitPrice - (LPrice * If(isShort, -1, 1))
                    If isShort Then
                        StopOrder.stopPrice = Math.Max(LPrice, StopOrder.stopPrice)
                    Else
                        StopOrder.stopPrice = Math.Min(LPrice, StopOrder.stopPrice)
                    End If
                End If
                If ip.Maximum_Relative_Price > 0.0 Then
                    LPrice = Abstracts.MarketMath.GetOffsetPrice(lf, ip.Maximum_Relative_Price, ip.Relative_Price_Unit, Quote)
                    LPrice = EntryOrder.limitPrice - (LPrice * If(isShort, -1, 1))
                    If isShort Then
                        StopOrder.stopPrice = Math.Min(LPrice, StopOrder.stopPrice)
                    Else
                        StopOrder.stopPrice = Math.Max(LPrice, StopOrder.stopPrice)
                    End If
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Resizes both legs so that the risk measure falls within the configured bounds, valuing
    ''' positions at the stored original quantity.
    ''' </summary>
    Private Sub DoQtyRisk(StopOrder As Abstracts.Order, EntryOrder As Abstracts.Order, ip As Order_Dynamic_Entry_Stop_ManagementInput, Result As Addin.StrategyUtilityOutput, Quote As Abstracts.Quote, OriginalQty As Single)
        If ip.Minimum_Quantity_Risk <= 0 AndAlso ip.Maximum_Quantity_Risk <= 0 Then Return
        If EntryOrder.limitPrice = 0D OrElse StopOrder.stopPrice = 0D Then
            Result.Errors.Add("Entry or Stop price equals zero")
            Return
        End If
        ' The absolute entry-to-stop distance is the per-unit loss used by
        ' Total_Entry_to_Stop_Loss_Risk sizing.
        Dim DiffInPrice = Math.Abs(EntryOrder.limitPrice - StopOrder.stopPrice)
        If DiffInPrice <= 0 Then
            Result.Errors.Add("Difference between entry and stop is zero")
            Return
        End If
        Dim IsOption As Boolean = Quote.IsOption
        Dim IsSoldShort As Boolean = EntryOrder.IsSoldShort
        Dim StopValue = MarketMath.CalulateMarketValue(StopOrder.stopPrice, CInt(Math.Abs(OriginalQty)), IsSoldShort, Quote.Multiplier)
        Dim EntryValue = MarketMath.CalulateMarketValue(EntryOrder.limitPrice, CInt(Math.Abs(OriginalQty)), IsSoldShort, Quote.Multiplier)
        ' When no bound is crossed, both legs end up with the entry's current quantity.
        Dim NewQty As Integer = CInt(EntryOrder.orderedQuantity)
        Select Case ip.Quantity_Risk_Type
            Case Order_Dynamic_Entry_Stop_ManagementInput.EnumRiskConstraintType.Total_Allocation_At_Entry
                'Entry Price * Quantity
                Dim NewRisk As Decimal = EntryValue
                Dim DampenedRisk As Decimal
                DampenedRisk = NewRisk
                Dim MinimumMet As Boolean
                ' MinimumMet is set when either bound is crossed; the crossed bound becomes the
                ' target amount.
                If ip.Minimum_Quantity_Risk > 0 AndAlso Not DataHelper.MeetsMinimum(NewRisk, ip.Minimum_Quantity_Risk) Then
                    DampenedRisk = ip.Minimum_Quantity_Risk
                    MinimumMet = True
                End If
                If ip.Maximum_Quantity_Risk > 0 AndAlso Not DataHelper.MeetsMaximum(NewRisk, ip.Maximum_Quantity_Risk) Then
                    DampenedRisk = ip.Maximum_Quantity_Risk
                    MinimumMet = True
                End If
                If MinimumMet Then
                    If Quote.IsOption Then
                        'Options are 100 times more expensive
                        NewQty = CInt((DampenedRisk / EntryOrder.limitPrice) / 100)
                    Else
                        ' Example: a maximum of 5000 at a limit of 20 gives 250. CInt rounds the
                        ' result to the nearest integer.
                        NewQty = CInt(DampenedRisk / EntryOrder.limitPrice)
                    End If
                End If
            Case Order_Dynamic_Entry_Stop_ManagementInput.EnumRiskConstraintType.Total_Entry_to_Stop_Loss_Risk
                'Amt At Risk = Entry Price * (Quantity)  – (Stop Price*( Quantity) )
                Dim NewRisk As Decimal = Math.Abs(StopValue - EntryValue)
                Dim DampenedRisk As Decimal
                DampenedRisk = NewRisk
                Dim MinimumMet As Boolean
                If ip.Minimum_Quantity_Risk > 0 AndAlso Not DataHelper.MeetsMinimum(NewRisk, ip.Minimum_Quantity_Risk) Then
                    DampenedRisk = ip.Minimum_Quantity_Risk
                    MinimumMet = True
                End If
                If ip.Maximum_Quantity_Risk > 0 AndAlso Not DataHelper.MeetsMaximum(NewRisk, ip.Maximum_Quantity_Risk) Then
                    DampenedRisk = ip.Maximum_Quantity_Risk
                    MinimumMet = True
                End If
                If MinimumMet Then
                    If Quote.IsOption Then
                        'Options are 100 times more expensive
                        NewQty = CInt((DampenedRisk / DiffInPrice) / 100)
                    Else
                        ' Example: a maximum of 500 with a 0.50 distance gives 1000, or 10 when
                        ' the quote is an option.
                        NewQty = CInt((DampenedRisk / DiffInPrice))
                    End If
                End If
        End Select

        ' Entry and stop always receive the same quantity, so the stop covers the whole entry.
        EntryOrder.orderedQuantity = NewQty
        StopOrder.orderedQuantity = NewQty
    End Sub
    ''' <summary>
    ''' Returns the price of the latest simplified point below or above the current quote, 0 when no
    ''' point qualifies, or -1 when there are fewer than 2 candles.
    ''' </summary>
    Private Function GetCriticalPoint(p As Data.HistoricalDataPointChain, e As Order_Dynamic_Entry_Stop_ManagementInput, Quote As Abstracts.Quote) As Single
        If p.Data.Count < 2 Then Return -1

        ' Reduces the candle price series to the points kept by SimplifyUtility.Simplify at
        ' Critical_Point_Tolerance.
        Dim LCriticalPoints = Global.garleDor.Simplifynet.SimplifyUtility.Simplify((From o In p.Data Select New garleDorPoint(o, e.Candle_Price_Type)).ToList, e.Critical_Point_Tolerance)
        ' The reference is the current quote at the Stop_Trigger price type, the same type the
        ' stop later triggers on.
        Dim QuotePrice = Quote.GetPriceFromPriceType(e.Stop_Trigger)
        Dim LPoint As garleDorPoint = Nothing
        Select Case e.Stop_Type
            Case Order_Dynamic_Entry_Stop_ManagementInput.EnumStopType.Last_Critical_Point_Below_Current_Price
                ' LastOrDefault picks the most recent qualifying point, because the points keep
                ' the order of the candle series.
                LPoint = LCriticalPoints.LastOrDefault(Function(i) i.Y < QuotePrice)
            Case Order_Dynamic_Entry_Stop_ManagementInput.EnumStopType.Last_Critical_Point_Above_Current_Price
                LPoint = LCriticalPoints.LastOrDefault(Function(i) i.Y > QuotePrice)
        End Select
        ' A result of 0 makes the caller report that the stop price can't be set yet.
        If LPoint Is Nothing Then
            QuotePrice = 0D
        Else
            QuotePrice = CDec(LPoint.Y)
        End If
        Return CSng(QuotePrice)
    End Function
End Class
