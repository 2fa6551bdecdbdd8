' Sizes and places a single market exit order for the position behind an associated order. GetData
' validates the input and then picks a path by mode. One mode sells the quantity reported for the
' account's current position in one symbol. Every other mode rebuilds what is still open from the
' root order's history: it groups entries and exits by symbol and action, then sizes the first
' open leg in full, up to a cap, or by a multiplier. Both paths hand the sizing to
' GenerateNewOrder, which copies the associated order, turns it into an exit, and places it.
Imports garleDor.Abstracts
Imports garleDor.Addin

<Serializable>
Public NotInheritable Class Sell_Manager_Simple
    Inherits StrategyUtilityBase

    ''' <summary>
    ''' The result carries either error text or one StrategyUtilityItemStatus whose Value reports
    ''' whether an exit was placed, or whether nothing was left to close.
    ''' </summary>
    Public Overloads Function GetData(e As Sell_Manager_SimpleInput) As StrategyUtilityOutput
        Dim output As New StrategyUtilityOutput
        ' The input's own errors are copied into the result, and a generic message is added when
        ' validation fails without giving a reason, so a rejected call never comes back empty.
        If Not e.IsValid() Then
            output.Errors.Clear()
            output.Errors.Add(e.Errors)
            If Not output.Errors.HasErrors Then
                output.Errors.Add("Check input")
            End If
            Return output
        End If
        Select Case e.Mode
            Case Sell_Manager_SimpleInput.EnumActivityMode.Sell_Remaining_Per_Current_Position_With_Same_Symbol
                Dim orderDataPointArgument As New Arguments.OrderDataPointArgument
                orderDataPointArgument.accountID = e.AssociatedOrderInfo.AssociatedOrder.accountID
                orderDataPointArgument.Data_Point_Type = AddInOrderApplication.EnumOrderDatPointType.Current_Number_Of_Shares
                orderDataPointArgument.AssociatedOrder = e.AssociatedOrderInfo.AssociatedOrder
                ' The quantity to sell comes from this data point, not from the position found
                ' below; the position only supplies the action that gets reversed.
                Dim modelAvailableQuantityResponse = e.garleDor.Order.GetOrderDataPoint(orderDataPointArgument)

                Dim symbol = e.AssociatedOrderInfo.AssociatedOrder.symbol
                If modelAvailableQuantityResponse.Errors.Any() OrElse modelAvailableQuantityResponse.Data = 0 Then
                    output.Errors.Add("No postions")
                    Return output
                End If
                ' By default the symbol is the associated order's own symbol; it is replaced only
                ' when a specific symbol is requested.
                If e.Only_Target_Specific_Symbol Then
                    If e.Symbol = Nothing Then
                        output.Errors.Add("Only_Target_Specific_Symbol : Symbol missing.")
                        Return output
                    End If
                    symbol = e.Symbol
                End If
                Dim accountPosition = e.garleDor.Order.GetAccountPositionsPerSymbol(e.AssociatedOrderInfo.AssociatedOrder.accountID,
                                                                                   symbol).FirstOrDefault
                If accountPosition Is Nothing Then
                    output.Errors.Add("No Poistions for " & symbol)
                    output.Add(New StrategyUtilityItemStatus(False))
                Else
                    ' GenerateNewOrder flips the action passed to it into its exit action, so the
                    ' position's own action is passed here as it stands.
                    Dim order = accountPosition.ConvertToOrder()

                    Dim response = GenerateNewOrder(e, order.orderAction, symbol, modelAvailableQuantityResponse.Data)

                    output.Add(New StrategyUtilityItemStatus(Not response.HasErrors))
                End If
            Case Else

                Dim rootOrder = e.garleDor.Order.GetAssociatedRootOrder(e.AssociatedOrderInfo)
                If rootOrder IsNot Nothing Then
                    ' Entries that are still INTERNALLY_DEFINED count alongside filled ones, so
                    ' their filledQuantity also feeds the per-leg totals below.
                    Dim EnteringOrders = rootOrder.OrderHistory.
                        Where(
                            (Function(x) x.IsEnteringTrade() AndAlso (x.orderStatus = OrderBase.EnumOrderStatus.INTERNALLY_DEFINED OrElse
                                                                      x.orderStatus = OrderBase.EnumOrderStatus.FILLED))).
                            ToList
                    If (EnteringOrders.Count > 0) Then
                        Dim entryCumulativePerLegPerSymbol As New List(Of KeyValuePair(Of String, Integer))
                        Dim exitingCumulativePerLegPerSymbol As New List(Of KeyValuePair(Of String, Integer))

                        Dim remainedSharesParameters As New StrategyUtilityItemStatus(False)

                        ' This checks that filled entry quantity equals filled exit quantity and
                        ' that no order in the history is INTERNALLY_DEFINED. In that case the
                        ' trade is already flat, and success is reported without placing an order.
                        If EnteringOrders.
                            Where(Function(x) x.orderStatus = OrderBase.EnumOrderStatus.FILLED).Sum(Function(x) x.filledQuantity) =
                            rootOrder.OrderHistory.Where(Function(x) x.IsExitingTrade() AndAlso (x.orderStatus = OrderBase.EnumOrderStatus.INTERNALLY_DEFINED OrElse
                                                                      x.orderStatus = OrderBase.EnumOrderStatus.FILLED)).
                            ToList.
                            Where(Function(x) x.orderStatus = OrderBase.EnumOrderStatus.FILLED).Sum(Function(x) x.filledQuantity) And
                            Not rootOrder.OrderHistory.Any(Function(x) x.orderStatus = OrderBase.EnumOrderStatus.INTERNALLY_DEFINED) Then

                            remainedSharesParameters.Value = True
                            output.Add(remainedSharesParameters)
                            Return output
                        End If

                        ' Legs are keyed as symbol, a colon, then the order action. The code later
                        ' splits on the first colon and parses the text after it back into an
                        ' action with CInt.
                        Dim entryPerLeg = From key In EnteringOrders
                                 Group By Key1 = key.Quote.symbol & ":" & key.orderAction
                                 Into Sectors = Group
                        Dim exit_PerLeg = From key In rootOrder.OrderHistory.Where(Function(x) x.IsExitingTrade() AndAlso (x.orderStatus = OrderBase.EnumOrderStatus.INTERNALLY_DEFINED OrElse
                                                                      x.orderStatus = OrderBase.EnumOrderStatus.FILLED)).
                                                                                                                        ToList
                                 Group By Key2 = key.Quote.symbol & ":" & key.orderAction
                                 Into Sectors = Group

                        Dim tobeClosedLeg As New KeyValuePair(Of String, Integer)
                        ' For each entry leg, remaining equals the leg's summed filledQuantity
                        ' minus the filled exits that match it. For example, entries that bought
                        ' 100 with exits that sold 30 leave 70 under the buy leg's key.
                        For Each en In entryPerLeg
                            ' Exit fills count against a leg only when the exit group's key is
                            ' the leg's symbol with the exit action of the leg's entry action.
                            Dim absoluteTotalOrderFileldQunatity = Convert.ToInt32((From y In exit_PerLeg
                                                                                    Where y.Key2 = en.Sectors.First().Quote.symbol & ":" & OrderBase.GetExitActionType(en.Sectors.First().orderAction)
                                                                                    Select y.Sectors.Sum(Function(p) p.filledQuantity)).
                                                                                    Sum)
                            tobeClosedLeg = New KeyValuePair(Of String, Integer)(
                                en.Key1,
                                Convert.ToInt32(
                                        en.Sectors.Sum(Function(x) x.filledQuantity) - absoluteTotalOrderFileldQunatity))
                            exitingCumulativePerLegPerSymbol.Add(tobeClosedLeg)
                        Next

                        ' This applies the mode to each leg's remaining quantity. Say 70 shares
                        ' remain: Sell_Remaining gives 70. Sell_Specific with a Total_Amount of 50
                        ' gives Min(70, 50), which is 50. Sell_Percentage multiplies, so a
                        ' Total_Amount of 0.5 gives 35.
                        For Each el In exitingCumulativePerLegPerSymbol
                            Select Case e.Mode
                                Case Sell_Manager_SimpleInput.EnumActivityMode.Sell_Remaining_Per_Associated_Order
                                    tobeClosedLeg = New KeyValuePair(Of String, Integer)(
                                        el.Key,
                                        el.Value)
                                Case Sell_Manager_SimpleInput.EnumActivityMode.Sell_Specific_Amount_Per_Associated_Order
                                    tobeClosedLeg = New KeyValuePair(Of String, Integer)(
                                        el.Key,
                                        Convert.ToInt32(Math.Min(el.Value, e.Total_Amount)))
                                Case Sell_Manager_SimpleInput.EnumActivityMode.Sell_Percentage_Per_Associated_Order
                                    tobeClosedLeg = New KeyValuePair(Of String, Integer)(
                                        el.Key,
                                        Convert.ToInt32(el.Value * e.Total_Amount))
                            End Select
                            ' Legs that come out as zero or negative are dropped, so a leg that is
                            ' already closed or oversold never produces an order.
                            If tobeClosedLeg.Value > 0 Then
                                entryCumulativePerLegPerSymbol.Add(tobeClosedLeg)
                            End If
                        Next
                        If e.Only_Target_Specific_Symbol = True Then
                            If e.Symbol = Nothing Then
                                output.Errors.Add("Only_Target_Specific_Symbol : Symbol missing. 1000")
                                Return output
                            End If
                            ' This matches only the symbol part of the key, and the comparison
                            ' ignores case.
                            entryCumulativePerLegPerSymbol.RemoveAll(Function(ss) ss.Key.Split(CChar(":"))(0).ToUpper <> e.Symbol.ToUpper)
                        End If
                        ' Only the first remaining leg is closed per call. If nothing remains, the
                        ' status added below stays False.
                        If entryCumulativePerLegPerSymbol.Any Then
                            Dim index = entryCumulativePerLegPerSymbol.First
                            ' The entry action is passed on unchanged, because GenerateNewOrder
                            ' turns it into the exit action.
                            Dim orderAction =
                                CType(CInt(index.Key.Split(CChar(":"))(1)), OrderBase.enumOrderAction)
                            Dim symbol = index.Key.Split(CChar(":"))(0)
                            Dim response = GenerateNewOrder(e, orderAction, symbol, index.Value)
                            remainedSharesParameters.Value = Not response.HasErrors
                        End If
                        output.Add(remainedSharesParameters)
                    Else
                        output.Errors.Add("can't capture main entry order leg")
                    End If

                Else
                    output.Errors.Add("No Root Order found")
                End If
        End Select
        Return output
    End Function


    ''' <summary>
    ''' The new order inherits every setting of the associated order except the ones overwritten
    ''' here. It is placed through the same order service that GetData queries, and the placement
    ''' response is returned so the caller can read HasErrors.
    ''' </summary>
    Private Shared Function GenerateNewOrder(
        e As Sell_Manager_SimpleInput,
        orderAction As OrderBase.enumOrderAction,
        symbol As String,
        quantity As Integer) As Response.GenericResponse(Of Order)
        Dim newOrder = e.AssociatedOrderInfo.AssociatedOrder.Copy()
        newOrder.orderedQuantity = quantity
        newOrder.Quote = New Quote(symbol)
        newOrder.orderAction = OrderBase.GetExitActionType(orderAction)
        ' Unlinking, dropping conditions and converting to a market order make the copy execute at
        ' once, without waiting on the original's triggers.
        newOrder.IsLinked = False

        With newOrder
            .DropAllConditions()
        End With
        With newOrder
            .ConvertToMarketOrder()
        End With
        With newOrder
            .priceType = OrderBase.EnumPriceType.Market
        End With
        With newOrder
            ' A fresh GUID keeps the copy from carrying the associated order's identity.
            .RenewGUID()
        End With
        ' Clearing the parent and root GUIDs detaches the exit from the original order tree.
        ' Without this, the exit stays in that tree, where later root-history scans like the one
        ' in GetData count its fills.
        If e.Disassociate_With_Orignal_Order Then
            newOrder.ParentGUID = Nothing
            newOrder.RootOrderGUID = Nothing
        End If
        Return e.garleDor.Order.PlaceOrder(newOrder)
    End Function

    ''' <summary>
    ''' Each read builds a new descriptor; UniqueGUID is the fixed value that identifies this
    ''' add-in.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Return New AddinClassInfo() With {
                   .Title = "[i] Sell Manager ( Single )",
                   .Description = "Systematically dynamically adjust order leg lots or shares based on various modes and criteria. Use on Sell legs only!",
                   .UniqueGUID = "F4EB11AE-AB0A-4C38-95F4-BFCB8F53F2A8",
                   .AddinType = AddinClassInfo.EnumAddinType.Strategy_Utility,
                   .QuickInfoURL = "http://www.garledor.example/DataWarehouse/Help/Manual/05_Working_With_garleDor/_Strategies/Strategy_Reference/Strategy_Utility/20_Sell_Manager_Simple.htm",
                    .Version = 1,
                    .Released = New Date(2016, 6, 12)
            }
        End Get
    End Property
End Class
