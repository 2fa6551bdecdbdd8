' Computes one decimal figure about an account's orders or positions on request from an add-in,
' selected by the data point type in the argument. Most figures are counts or sums over the
' account's order-list pool or account-position pool held by the data manager. The linked figures
' first resolve a root order or a symbol from the argument's associated order and then restrict
' the pool to it. Several cases also pick filters or a quote price by searching the type's enum
' name for substrings, so renaming an enum member changes the result. Failures are reported
' through the response's error list rather than thrown.
Imports System.Web.Script.Serialization
Imports garleDor.Data.DataContainers
Imports garleDor.Abstracts
Imports garleDor.Addin.AddInOrderApplication
Imports garleDor.Arguments
Imports garleDor.Response
Imports garleDor.Interfaces
Imports ICSharpCode
Imports ICSharpCode.AvalonEdit.Utils
Imports garleDor.Abstracts.OrderBase
Imports garleDor.Linx.Server

Namespace Core
Partial Public NotInheritable Class OrderApplication
    Inherits BaseApplication
    Implements IAddInOrderApplicationInterface

#Region "Properties Region"

#End Region

#Region "Methods Region"


    ''' <summary>
    ''' Fills response.Data for the requested type or adds an error; callers should check Errors
    ''' first, because on any failure Data stays at its Decimal default of zero, which is
    ''' indistinguishable from a genuine zero result.
    ''' </summary>
    Public Function GetOrderDataPoint(e As OrderDataPointArgument) As GenericResponse(Of Decimal) Implements IAddInOrderApplicationInterface.GetOrderDataPoint
        Dim response As New GenericResponse(Of Decimal)()

        ' Checked before the Try, so a missing account returns only this error and none of the
        ' pools are indexed.
        If e.accountID = Nothing Then
            response.Errors.Add("Account ID is empty")
            Return response
        End If

        ' Any exception raised inside a case, such as a root-order lookup returning Nothing and
        ' then being dereferenced, lands in the Catch below and is reported as an error instead of
        ' propagating to the add-in.
        Try

            ' Shared by several cases. Only the two price-difference cases use bid and ask, and
            ' each of those cases assigns the value it reads before reading it.
            Dim rootOrder As Order
            Dim bid As Decimal
            Dim acctPosition As AccountPosition
            Dim currentQuote As Quote
            Dim ask As Decimal


            ' Cases that exit early return from inside the Try; all others fall through to the
            ' single Return at the end of the method.
            Select Case e.Data_Point_Type

                Case EnumOrderDatPointType.ALL_SIDES_QUANTITY_TRADED
                    ' Absolute values are summed so short positions add to the total instead of
                    ' cancelling long ones: cost-basis values of 500 and -300 give 800.
                    response.Data = Master.DataManager.PoolOfAccountPositions(e.accountID).Items.Sum(Function(a) Math.Abs(CType(a, AccountPosition).GetCostBasisMartketValue()))

                Case EnumOrderDatPointType.OPEN_ORDERS
                    ' "Open" means exactly the AtExchange status; orders in any other status are
                    ' not counted.
                    response.Data = CDec(Master.DataManager.PoolOfOrderList(e.accountID).Items.Where(Function(a) CType(a, OrderList).orderStatus = EnumOrderStatus.AtExchange).Count())

                Case EnumOrderDatPointType.OPEN_ENTERING_ORDERS
                    response.Data = CDec(Master.DataManager.PoolOfOrderList(e.accountID).Items.Where(Function(a) CType(a, OrderList).orderStatus = EnumOrderStatus.AtExchange AndAlso CType(a, OrderList).IsEnteringTrade()).Count())

                Case EnumOrderDatPointType.OPEN_EXITING_ORDERS
                    response.Data = CDec(Master.DataManager.PoolOfOrderList(e.accountID).Items.Where(Function(a) CType(a, OrderList).orderStatus = EnumOrderStatus.AtExchange AndAlso CType(a, OrderList).IsExitingTrade()).Count())

                Case EnumOrderDatPointType.LINKED_ORDERS_COUNT

                    ' Linked counts match orders by associatedRootOrderId against the root's
                    ' orderId, so an order with no root association is never counted here.
                    Dim linkedRootOrder = GetRootOrderPerAssociatedOrder(e.AssociatedOrder)

                    response.Data = CDec(Master.DataManager.PoolOfOrderList(e.accountID).Items.Where(Function(a) CType(a, OrderList).associatedRootOrderId = linkedRootOrder.orderId).Count())

                Case EnumOrderDatPointType.LINKED_OPEN_ORDERS_COUNT

                    Dim linkedRootOrder = GetRootOrderPerAssociatedOrder(e.AssociatedOrder)

                    response.Data = CDec(Master.DataManager.PoolOfOrderList(e.accountID).Items.Where(Function(a) CType(a, OrderList).associatedRootOrderId = linkedRootOrder.orderId AndAlso CType(a, OrderList).orderStatus = EnumOrderStatus.AtExchange).Count())

                Case EnumOrderDatPointType.LINKED_OPEN_ORDERS_COUNT_ENTERING

                    Dim linkedRootOrder = GetRootOrderPerAssociatedOrder(e.AssociatedOrder)

                    response.Data = CDec(Master.DataManager.PoolOfOrderList(e.accountID).Items.Where(Function(a) CType(a, OrderList).associatedRootOrderId = linkedRootOrder.orderId AndAlso CType(a, OrderList).orderStatus = EnumOrderStatus.AtExchange AndAlso CType(a, OrderList).IsEnteringTrade()).Count())

                Case EnumOrderDatPointType.ALL_PL_DOLLAR
                    response.Data = Master.DataManager.PoolOfAccountPositions(e.accountID).Items.Sum(Function(a) CType(a, AccountPosition).UnrealizedGain)


                Case EnumOrderDatPointType.LINKED_CURRENT_PRICE_VS_ENTRY_RISK_PCT, EnumOrderDatPointType.LINKED_CURRENT_PRICE_VS_ENTRY_RISK_DOLLAR, EnumOrderDatPointType.LINKED_CURRENT_PRICE_VS_ENTRY_RISK_PLAIN_TEXT

                    ' The three types in this case return the same price difference; PCT, DOLLAR
                    ' and PLAIN_TEXT do not change the arithmetic.
                    rootOrder = GetRootOrder(e.AssociatedOrder)

                    If rootOrder Is Nothing Then
                        response.Errors.Add("No associated root order")
                        Return response
                    End If

                    ' The most recent entering entry in the root's history supplies the symbol, so
                    ' positions are looked up by what was actually bought rather than by the
                    ' root's own symbol.
                    Dim targetOrder As OrderHistoryReference = rootOrder?.OrderHistory.LastOrDefault(Function(u) u.IsEnteringTrade())

                    If targetOrder Is Nothing Then
                        response.Errors.Add("No matching entering order :GetOrderDataPoint")
                        Return response
                    End If

                    Dim symbol = targetOrder?.symbol

                    If symbol = Nothing Then
                        response.Errors.Add("No symbol found :GetOrderDataPoint")
                        Return response
                    End If

                    ' Only the first position with that symbol is used, and its PricePaid is the
                    ' entry price.
                    acctPosition = Master.DataManager.PoolOfAccountPositions(e.accountID).Items.FirstOrDefault(Function(a) CType(a, AccountPosition).symbol = symbol)

                    If acctPosition Is Nothing Then
                        response.Errors.Add("No symbol found in account positions : " & symbol & "GetOrderDataPoint")
                        Return response
                    End If

                    ' Each of the checks above and below returns immediately with a specific
                    ' error, so the quote is fetched only after a root order, an entering entry, a
                    ' symbol and a position have all been found.
                    currentQuote = Master.Applications.Data.Quote(symbol)

                    If currentQuote Is Nothing Then
                        response.Errors.Add("No symbol found in quotes : " & symbol & "GetOrderDataPoint")
                        Return response
                    End If


                    ' The price is chosen by searching the enum name, with both sides uppercased
                    ' so the match ignores case. Every type routed here contains "_CURRENT_PRICE_"
                    ' and none contains "_ASK_" or "_BID_", so the last trade price is what gets
                    ' used.
                    If e.Data_Point_Type.ToString().ToUpper().Contains("_ASK_".ToUpper()) Then
                        bid = currentQuote.ask
                    End If

                    If e.Data_Point_Type.ToString().ToUpper().Contains("_BID_".ToUpper()) Then
                        bid = currentQuote.bid
                    End If


                    If e.Data_Point_Type.ToString().ToUpper().Contains("_Current_Price_".ToUpper()) Then
                        bid = currentQuote.lastTrade
                    End If

                    ' A Decimal compared with Nothing is compared with zero, so a quote whose
                    ' chosen price is 0 is reported as having no price.
                    If bid = Nothing Then
                        response.Errors.Add("No price found : " & symbol & "GetOrderDataPoint" & e.Data_Point_Type.ToString())
                        Return response
                    End If

                    ' Current price minus entry price. A last trade of 105.50 against a PricePaid
                    ' of 100 gives 5.50, and a price below entry gives a negative value.
                    response.Data = bid - acctPosition.PricePaid

                    Return response


                Case EnumOrderDatPointType.LINKED_LASTEST_PRICE_VS_Modify_ENTRY_RISK_PCT, EnumOrderDatPointType.LINKED_LASTEST_PRICE_VS_Modify_ENTRY_RISK_DOLLAR, EnumOrderDatPointType.LINKED_LASTEST_PRICE_VS_Modify_RISK_PLAIN_TEXT

                    ' Unlike the current-price case, the symbol comes from the root order itself,
                    ' not from its history.
                    rootOrder = GetRootOrder(e.AssociatedOrder)

                    If rootOrder Is Nothing Then
                        response.Errors.Add("No associated root order")
                        Return response
                    End If

                    Dim symbol As String = rootOrder.symbol


                    If symbol = Nothing Then
                        response.Errors.Add("No symbol found :GetOrderDataPoint")
                        Return response
                    End If

                    ' The first order-list entry with that symbol is used whatever its status, and
                    ' its limitPrice is the reference price.
                    Dim listOrder As OrderList = Master.DataManager.PoolOfOrderList(e.accountID).Items.FirstOrDefault(Function(a) CType(a, OrderList).symbol = symbol)

                    If listOrder Is Nothing Then
                        response.Errors.Add("No symbol found in orderList : " & symbol & "GetOrderDataPoint")
                        Return response
                    End If

                    currentQuote = Master.Applications.Data.Quote(symbol)

                    If currentQuote Is Nothing Then
                        response.Errors.Add("No symbol found in quotes : " & symbol & "GetOrderDataPoint")
                        Return response
                    End If


                    ' These are the same name-based price rules as the current-price case above,
                    ' and the latest price is the last trade. Later matches win.
                    If e.Data_Point_Type.ToString().ToUpper().Contains("_ASK_".ToUpper()) Then
                        ask = currentQuote.ask
                    End If

                    If e.Data_Point_Type.ToString().ToUpper().Contains("_BID_".ToUpper()) Then
                        ask = currentQuote.bid
                    End If


                    If e.Data_Point_Type.ToString().ToUpper().Contains("_Current_Price_".ToUpper()) OrElse e.Data_Point_Type.ToString().ToUpper().Contains("_LASTEST_PRICE_".ToUpper()) Then
                        ask = currentQuote.lastTrade
                    End If

                    If ask = Nothing Then
                        response.Errors.Add("No price found : " & symbol & "GetOrderDataPoint" & e.Data_Point_Type.ToString())
                        Return response
                    End If

                    ' Latest price minus the order's limit price. A last trade of 48 against a
                    ' limit of 50 gives -2.
                    response.Data = ask - listOrder.limitPrice

                    Return response

                Case EnumOrderDatPointType.OPEN_POSITION_COUNT
                    ' Counts every position row in the account, with no filter on side, type or
                    ' quantity.
                    response.Data = CDec(Master.DataManager.PoolOfAccountPositions(e.accountID).Items.Count)

                Case EnumOrderDatPointType.LINKED_LIVE_ENTERING_ORDER_COUNT, EnumOrderDatPointType.LINKED_DEAD_ENTERING_ORDER_COUNT

                    Dim symbol As String = e.AssociatedOrder.symbol

                    ' Matching is by symbol only, not by root order, so entering orders from
                    ' unrelated chains on the same symbol are counted too.
                    Dim orders As List(Of BaseAbstract) = Master.DataManager.PoolOfOrderList(e.accountID).Items.Where(Function(a) CType(a, OrderList).symbol = symbol AndAlso CType(a, OrderList).IsEnteringTrade()).ToList

                    ' No matching entering orders is a valid answer of zero, not an error.
                    If orders Is Nothing OrElse orders.Count = 0 Then
                        response.Data = CDec(0)
                        Return response
                    End If

                    Select Case e.Data_Point_Type

                        Case EnumOrderDatPointType.LINKED_LIVE_ENTERING_ORDER_COUNT
                            ' Live means AtExchange and dead means Completed; orders in any other
                            ' status fall into neither count.
                            response.Data = CDec(orders.Where(Function(o) CType(o, OrderList).orderStatus = EnumOrderStatus.AtExchange).Count())

                        Case EnumOrderDatPointType.LINKED_DEAD_ENTERING_ORDER_COUNT
                            response.Data = CDec(orders.Where(Function(o) CType(o, OrderList).orderStatus = EnumOrderStatus.Completed).Count())

                    End Select


                Case EnumOrderDatPointType.GET_LINKED_POSITION_PNL_PERCENT, EnumOrderDatPointType.GET_LINKED_POSITION_SIZE, EnumOrderDatPointType.GET_LINKED_POSITION_PNL_DOLLAR, EnumOrderDatPointType.GET_LINKED_POSITION_AVERAGE_PRICE

                    Dim symbol As String = e.AssociatedOrder.symbol

                    ' All positions with the associated order's symbol are collected, so sums
                    ' below cover every matching row.
                    Dim acctPositions = Master.DataManager.PoolOfAccountPositions(e.accountID).Items.Where(Function(a) CType(a, AccountPosition).symbol = symbol).ToList()

                    If acctPositions Is Nothing OrElse acctPositions.Count = 0 Then
                        ' With no positions, SIZE answers 0 without an error; every other type in
                        ' this case skips the Else branch and falls through to the error below.
                        If e.Data_Point_Type <> EnumOrderDatPointType.GET_LINKED_POSITION_SIZE Then
                        Else
                            response.Data = 0
                            Return response
                        End If

                        response.Errors.Add("No account positions found. " & e.Data_Point_Type.ToString())
                        Return response
                    End If

                    Select Case e.Data_Point_Type

                        Case EnumOrderDatPointType.GET_LINKED_POSITION_PNL_PERCENT
                            ' Percentages are added, not averaged: two positions at 5 and -2
                            ' percent give 3.
                            response.Data = acctPositions.Sum(Function(a) CType(a, AccountPosition).Unrealized_PCT_Gain)

                        Case EnumOrderDatPointType.GET_LINKED_POSITION_PNL_DOLLAR
                            response.Data = acctPositions.Sum(Function(a) CType(a, AccountPosition).UnrealizedGain)

                        Case EnumOrderDatPointType.GET_LINKED_POSITION_SIZE
                            response.Data = CDec(acctPositions.Sum(Function(a) CType(a, AccountPosition).qty))

                        Case EnumOrderDatPointType.GET_LINKED_POSITION_AVERAGE_PRICE
                            ' Only the first matching position's PricePaid is returned; when a
                            ' symbol has several rows the others are ignored.
                            response.Data = CType(acctPositions.FirstOrDefault(), AccountPosition).PricePaid()

                    End Select


                Case EnumOrderDatPointType.LINKED_PL_DOLLAR, EnumOrderDatPointType.LINKED_PL_PCT

                    rootOrder = GetRootOrder(e.AssociatedOrder)

                    Dim orderIds As List(Of String) = rootOrder.OrderHistory.Select(Function(u) u.orderId).ToList()

                    Dim enteringSymbols As List(Of String) = rootOrder.OrderHistory.Where(Function(u) u.IsEnteringTrade()).Select(Function(u) u.symbol).Distinct().ToList()

                    ' Positions are matched on the root order's symbol; if GetRootOrder returned
                    ' Nothing, the dereferences above throw and the Catch reports it.
                    Dim linkedPositions As IEnumerable(Of BaseAbstract) = Master.DataManager.PoolOfAccountPositions(e.accountID).Items.Where(Function(a) CType(a, AccountPosition).symbol = rootOrder.symbol)

                    If linkedPositions Is Nothing OrElse linkedPositions.Count() = 0 Then
                        response.Errors.Add("No account positions found. " & e.Data_Point_Type.ToString())
                        Return response
                    End If

                    Select Case e.Data_Point_Type

                        Case EnumOrderDatPointType.LINKED_PL_DOLLAR
                            response.Data = linkedPositions.Sum(Function(a) CType(a, AccountPosition).UnrealizedGain)

                        Case EnumOrderDatPointType.LINKED_PL_PCT
                            response.Data = linkedPositions.Sum(Function(a) CType(a, AccountPosition).Unrealized_PCT_Gain)

                    End Select

                Case EnumOrderDatPointType.LINKED_POSITION_COUNT

                    Dim linkedRootOrder = GetRootOrderPerAssociatedOrder(e.AssociatedOrder)

                    ' The count is the number of position rows with the root's symbol, not their
                    ' quantity.
                    response.Data = CDec(Master.DataManager.PoolOfAccountPositions(e.accountID).Items.Where(Function(a) CType(a, AccountPosition).symbol = linkedRootOrder.symbol).Count())

                Case EnumOrderDatPointType.ALL_CLOSED_ENTERING_ORDERS_COUNT
                    rootOrder = GetRootOrder(e.AssociatedOrder)
                    If rootOrder IsNot Nothing Then
                        ' Only fully filled entries count as closed; partly filled entering orders
                        ' are excluded.
                        response.Data = CDec(rootOrder.OrderHistory.Where(Function(u) u.IsCompletelyFilled() AndAlso u.IsEnteringTrade()).Count())
                    Else
                        response.Errors.Add("Root order not found ")
                    End If

                Case EnumOrderDatPointType.ALL_CLOSED_EXITING_ORDERS_COUNT
                    rootOrder = GetRootOrder(e.AssociatedOrder)
                    If rootOrder IsNot Nothing Then
                        response.Data = CDec(rootOrder.OrderHistory.Where(Function(u) u.IsCompletelyFilled() AndAlso u.IsExitingTrade()).Count())
                    Else
                        response.Errors.Add("Root order not found ")
                    End If

                Case Else

                    ' Every remaining type goes through a chain of name-based filters that narrow
                    ' this list one after another before the final calculation. Unsupported types
                    ' still run the filters and then reach the error below.
                    Dim ApList = Master.DataManager.PoolOfAccountPositions(e.accountID).Items.Where(Function(a) CType(a, AccountPosition) IsNot Nothing)

                    ' The filters compose. LONG_CALLS_QUANTITY passes the CALLS filter and then
                    ' the LONG filter, leaving only long call positions.
                    If e.Data_Point_Type.ToString().ToUpper().Contains("CALLS") Then
                        ApList = ApList.Where(Function(a) CType(a, AccountPosition).callPut = OptionChainBase.EnumchainType.Call_).Select(Function(a) CType(a, BaseAbstract))
                    End If

                    If e.Data_Point_Type.ToString().ToUpper().Contains("PUTS") Then
                        ApList = ApList.Where(Function(a) CType(a, AccountPosition).callPut = OptionChainBase.EnumchainType.Put).Select(Function(a) CType(a, BaseAbstract))
                    End If

                    If e.Data_Point_Type.ToString().ToUpper().Contains("LONG") Then
                        ApList = ApList.Where(Function(a) CType(a, AccountPosition).longOrShort = AccountPosition.EnumLongShort.Long).Select(Function(a) CType(a, BaseAbstract))
                    End If

                    If e.Data_Point_Type.ToString().ToUpper().Contains("SHORT") Then
                        ApList = ApList.Where(Function(a) CType(a, AccountPosition).longOrShort = AccountPosition.EnumLongShort.Short).Select(Function(a) CType(a, BaseAbstract))
                    End If

                    ' A name containing both OPTIONS and SHARES applies neither of these two
                    ' filters and keeps both kinds of position.
                    If e.Data_Point_Type.ToString().ToUpper().Contains("OPTIONS") AndAlso Not e.Data_Point_Type.ToString().ToUpper().Contains("SHARES") Then
                        ApList = ApList.Where(Function(a) CType(a, AccountPosition).IsOption).Select(Function(a) CType(a, BaseAbstract))
                    End If

                    If e.Data_Point_Type.ToString().ToUpper().Contains("SHARES") AndAlso Not e.Data_Point_Type.ToString().ToUpper().Contains("OPTIONS") Then
                        ApList = ApList.Where(Function(a) Not CType(a, AccountPosition).IsOption).Select(Function(a) CType(a, BaseAbstract))
                    End If

                    ' Types with no matching substring, such as ALL_POSITIONS_QUANTITY, reach this
                    ' Select with the full non-null list.
                    Select Case e.Data_Point_Type

                        Case EnumOrderDatPointType.LINKED_PL_DOLLAR, EnumOrderDatPointType.OPTIONS_UNREALIZED_DOLLAR, EnumOrderDatPointType.CALLS_UNREALIZED_DOLLAR, EnumOrderDatPointType.PUTS_UNREALIZED_DOLLAR, EnumOrderDatPointType.SHARES_UNREALIZED_DOLLAR, EnumOrderDatPointType.LONG_POSITION_PL_DOLLAR, EnumOrderDatPointType.SHORT_POSITION_PL_DOLLAR, EnumOrderDatPointType.LONG_OPTIONS_PL_DOLLAR, EnumOrderDatPointType.SHORT_OPTIONS_PL_DOLLAR
                            response.Data = ApList.Sum(Function(a) CType(a, AccountPosition).UnrealizedGain)

                        Case EnumOrderDatPointType.OPTIONS_QUANTITY, EnumOrderDatPointType.CALLS_QUANTITY, EnumOrderDatPointType.PUTS_QUANTITY, EnumOrderDatPointType.LONG_CALLS_QUANTITY, EnumOrderDatPointType.SHORT_CALLS_QUANTITY, EnumOrderDatPointType.LONG_PUTS_QUANTITY, EnumOrderDatPointType.SHORT_PUTS_QUANTITY
                            ' The option filter is applied again here, so even after the name
                            ' filters only option rows are summed. Quantities of 2 and -3 give 5.
                            response.Data = CDec(ApList.Where(Function(a) CType(a, AccountPosition).IsOption).Sum(Function(a) Math.Abs(CType(a, AccountPosition).qty)))

                        Case EnumOrderDatPointType.SHARES_QUANTITY
                            ' Only non-option rows are summed by absolute quantity: 100 long
                            ' shares and -50 short shares give 150.
                            response.Data = CDec(ApList.Where(Function(a) Not CType(a, AccountPosition).IsOption).Sum(Function(a) Math.Abs(CType(a, AccountPosition).qty)))

                        Case EnumOrderDatPointType.ALL_POSITIONS_QUANTITY
                            response.Data = CDec(ApList.Sum(Function(a) Math.Abs(CType(a, AccountPosition).qty)))

                        Case Else
                            ' Types that match none of the named groups get this error and keep a
                            ' Data of zero.
                            response.Errors.Add("Order Data Point Type not supported ")

                    End Select

            End Select

        Catch ex As Exception

            ' The exception object itself is added to the error list, and Data keeps whatever was
            ' assigned before the failure, zero if nothing was.
            response.Errors.Add(ex)

        End Try

        ' Reached by every case that does not return early, including those that only added an
        ' error.
        Return response

    End Function


#End Region

End Class
End Namespace
