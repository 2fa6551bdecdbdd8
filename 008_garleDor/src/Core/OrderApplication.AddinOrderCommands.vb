' Provides the order commands that OrderApplication exposes to add-ins: bulk close, cancel and
' clear operations over an account's positions and order lists, plus helpers that build and place
' market, limit and stop-limit orders. Most methods select items from the per-account pools held
' by Master.DataManager. They then pass each item to a single-item routine such as
' SetPositionToZero, CancelOrder or PlaceOrder, defined elsewhere in the class. Exceptions are
' mostly caught and gathered into a BasicResponse, so callers check the response's errors rather
' than catching. Removal from a pool takes two steps: items are first flagged with MarkForRemoval,
' and the pool then deletes all flagged items in one pass.
Imports garleDor.Utilities

Imports System.Reactive.Subjects

Imports System.Reactive
Imports System.Reactive.Linq
Imports System.Xml.Serialization
Imports garleDor.Abstracts
Imports garleDor.Data.DataContainers
Imports garleDor.Data

Namespace Core
	Partial Public NotInheritable Class OrderApplication
		Inherits BaseApplication
		Implements garleDor.Interfaces.IAddInOrderApplicationInterface

		''' <summary>
		''' Closes every position in the account's pool that the predicate accepts, zeroing each
		''' through SetPositionToZero. Any exception is added to the returned response instead of
		''' propagating, including one raised by the pool lookup or by the predicate itself.
		''' </summary>
		Public Function CloseAllOpenPositionsUsingFunction(accountID As String, a As Func(Of AccountPosition, Boolean)) As garleDor.Response.BasicResponse

			Dim resp As New garleDor.Response.BasicResponse

			Try

				' ToList takes a snapshot of every matching position before the first
				' SetPositionToZero runs. The first exception stops the loop and is recorded in resp.
				' Positions already closed stay closed.
				Master.DataManager.PoolOfAccountPositions(accountID).Items.Where(a).ToList.ForEach(Sub(h) SetPositionToZero(DirectCast(h, Abstracts.AccountPosition)))

			Catch ex As Exception
				resp.AddError(ex)

			End Try

			Return resp

		End Function


		''' <summary>
		''' Cancels each order list entry of the account that the predicate accepts, delegating to
		''' CancelOrderInOrderList. That call's errors are appended to the response, so one failed
		''' cancel does not stop the rest. No ToList snapshot is taken first, so the pool is
		''' enumerated while each cancel runs.
		''' </summary>
		Public Function CancelOrderUsingFunction(accountID As String, a As Func(Of OrderList, Boolean)) As garleDor.Response.BasicResponse

			Dim resp As New garleDor.Response.BasicResponse

			Try


				Master.DataManager.PoolOfOrderList(accountID).Items.Where(a).ForEach(Sub(h) resp.Errors.Add(CancelOrderInOrderList(DirectCast(h, Abstracts.OrderList)).Errors))

			Catch ex As Exception
				resp.AddError(ex)

			End Try

			Return resp

		End Function

		''' <summary>
		''' Removes from the account's order list pool every entry the predicate accepts. The
		''' predicate alone decides which entries go; no order status is checked here.
		''' </summary>
		Public Function RemoveExecutedOrdersByFunction(accountID As String, a As Func(Of OrderList, Boolean)) As garleDor.Response.BasicResponse
			Dim resp As New garleDor.Response.BasicResponse

			Try


				' Entries are only flagged at this point, so the pool is not altered while Where
				' is still enumerating it.
				Master.DataManager.PoolOfOrderList(accountID).Items.Where(a).ForEach(Sub(h As OrderList) h.MarkForRemoval())

				' Second pass: deletes in a single step everything flagged above.
				Master.DataManager.PoolOfOrderList(accountID).RemoveAllByMarkedForRemoval()


			Catch ex As Exception
				resp.AddError(ex)

			End Try

			Return resp
		End Function

		''' <summary>
		''' Removes the account's entries for one symbol that were placed at or after TimeFrom and
		''' whose span from placement to last fill exceeds t. Example: placed 10:00 and last filled
		''' 10:07 with t of 5 minutes gives 7 &gt; 5, so the entry is removed. With t of 10 minutes
		''' it stays.
		''' </summary>
		Public Function RemoveExecutedOrdersOlderThan(accountID As String, symbol As String, TimeFrom As Date, t As System.TimeSpan) As garleDor.Response.BasicResponse
			Dim resp As New garleDor.Response.BasicResponse

			Try


				' TypeOf guards the casts that follow, and the null-or-empty test skips entries
				' with no symbol before the comparison. AndAlso short-circuits, so the later casts
				' and date math only run on OrderList items that carry a symbol.
				Master.DataManager.PoolOfOrderList(accountID).Items.Where(Function(f) TypeOf f Is OrderList AndAlso Not System.String.IsNullOrEmpty(DirectCast(f, OrderList).symbol) AndAlso DirectCast(f, OrderList).symbol = symbol AndAlso DirectCast(f, OrderList).orderPlacedTime >= TimeFrom AndAlso DirectCast(f, OrderList).getLastFillDate.Subtract(DirectCast(f, OrderList).orderPlacedTime) > t).ForEach(Sub(h As OrderList) h.MarkForRemoval())

				' Deletes the entries flagged by the filter above in a separate pass, after
				' enumeration has finished.
				Master.DataManager.PoolOfOrderList(accountID).RemoveAllByMarkedForRemoval()

			Catch ex As Exception
				resp.AddError(ex)

			End Try

			Return resp

		End Function


		''' <summary>
		''' Cancels by the entry's account and order ID, taking the default path, which also asks
		''' for the root order to be cancelled.
		''' </summary>
		Public Function CancelOrderInOrderList(o As Abstracts.OrderList) As garleDor.Response.BasicResponse Implements garleDor.Interfaces.IAddInOrderApplicationInterface.CancelOrderInOrderList
			Return CancelOrderInOrderListByOrderID(o.accountID, o.OrderID)
		End Function

		''' <summary>
		''' Queued orders are identified by ItemGUID rather than by an order ID.
		''' </summary>
		Public Function CancelOrderInOrderQueue(o As Abstracts.Order) As garleDor.Response.BasicResponse Implements garleDor.Interfaces.IAddInOrderApplicationInterface.CancelOrderInOrderQueue
			Return CancelOrderInOrderQueueByOrderID(o.accountID, o.ItemGUID)

		End Function

		''' <summary>
		''' Zeros each position in list order and reports the outcome as a Boolean. The first
		''' exception stops the loop and returns False, leaving earlier positions closed and later
		''' ones untouched.
		''' </summary>
		Public Function CloseAllPositions(p As List(Of AccountPosition)) As Boolean Implements garleDor.Interfaces.IAddInOrderApplicationInterface.CloseAllPositions
			Try


				For Each i In p

					SetPositionToZero(i)


				Next

			Catch ex As Exception
				Return False
			End Try

			Return True


		End Function

		''' <summary>
		''' Closes positions whose unrealized gain is below zero; a gain of exactly zero counts as
		''' neither loser nor winner and is kept. A False result from CloseAllPositions becomes one
		''' generic error, so the response does not say which position failed.
		''' </summary>
		Public Function CloseAllLosers(accountID As String) As garleDor.Response.BasicResponse Implements garleDor.Interfaces.IAddInOrderApplicationInterface.CloseAllLosers
			Dim p = GetAccountPositionsPerAccountID(accountID)
			Dim LNewList = p.Where(Function(a) a.UnrealizedGain.CompareTo(0) < 0).ToList
			Dim resp As New garleDor.Response.BasicResponse

			If LNewList Is Nothing Then
				resp.Errors.Add($"No Positions found with ACCT# {accountID}.")
			Else
				If Not CloseAllPositions(LNewList) Then
					resp.AddError(New Exception("Problem while closing a position."))
				End If
			End If

			Return resp


		End Function

		''' <summary>
		''' Selects only non-option positions on the long side, so long option positions stay open.
		''' </summary>
		Public Function CloseAllSharesLong(accountID As String) As garleDor.Response.BasicResponse Implements garleDor.Interfaces.IAddInOrderApplicationInterface.CloseAllSharesLong
			Dim p = GetAccountPositionsPerAccountID(accountID)
			Dim LNewList = p.Where(Function(a) Not a.IsOption AndAlso a.longOrShort = AccountPosition.EnumLongShort.Long).ToList
			Dim resp As New garleDor.Response.BasicResponse

			If LNewList Is Nothing Then
				resp.Errors.Add($"No Positions found with ACCT# {accountID}.")
			Else
				If Not CloseAllPositions(LNewList) Then
					resp.AddError(New Exception("Problem while closing a long position."))
				End If
			End If

			Return resp

		End Function

		''' <summary>
		''' Counterpart of CloseAllSharesLong, selecting non-option positions on the short side.
		''' </summary>
		Public Function CloseAllSharesShort(accountID As String) As garleDor.Response.BasicResponse Implements garleDor.Interfaces.IAddInOrderApplicationInterface.CloseAllSharesShort
			Dim p = GetAccountPositionsPerAccountID(accountID)
			Dim LNewList = p.Where(Function(a) Not a.IsOption AndAlso a.longOrShort = AccountPosition.EnumLongShort.Short).ToList
			Dim resp As New garleDor.Response.BasicResponse

			If LNewList Is Nothing Then
				resp.Errors.Add($"No Positions found with ACCT# {accountID}.")
			Else
				If Not CloseAllPositions(LNewList) Then
					resp.AddError(New Exception("Problem while closing a short position."))
				End If
			End If

			Return resp

		End Function

		''' <summary>
		''' Closes positions with a gain strictly above zero. Example: gains of -5, 0 and 12 select
		''' only the position at 12.
		''' </summary>
		Public Function CloseAllWinners(accountID As String) As garleDor.Response.BasicResponse Implements garleDor.Interfaces.IAddInOrderApplicationInterface.CloseAllWinners
			Dim p = GetAccountPositionsPerAccountID(accountID)
			Dim LNewList = p.Where(Function(a) a.UnrealizedGain.CompareTo(0) > 0).ToList
			Dim resp As New garleDor.Response.BasicResponse


			If LNewList Is Nothing Then
				resp.Errors.Add($"No Positions found with ACCT# {accountID}.")
			Else
				If Not CloseAllPositions(LNewList) Then
					resp.AddError(New Exception("Problem while closing a position."))

				End If

			End If

			Return resp


		End Function


		''' <summary>
		''' Looks up the entry first, so a missing order yields a response with a descriptive error
		''' instead of an exception. CancelRootOrder is passed through to CancelOrder unchanged.
		''' </summary>
		Public Function CancelOrderInOrderListByOrderIDWithRootOption(AccountID As String, OrderID As String, CancelRootOrder As Boolean) As garleDor.Response.BasicResponse Implements garleDor.Interfaces.IAddInOrderApplicationInterface.CancelOrderInOrderListByOrderIDWithRootOption

			Dim ol As Abstracts.OrderList = Me.GetOrderlist(AccountID, OrderID)

			If ol Is Nothing Then
				Dim resp As New garleDor.Response.BasicResponse
				resp.Errors.Add($"No Order found with ACCT# {AccountID} & OrderID {OrderID}.")

				Return resp
			Else
				Return CancelOrder(ol, CancelRootOrder)
			End If
		End Function
		''' <summary>
		''' Cancels every entry whose symbol equals the given one and merges each CancelOrder
		''' result's errors into one response. An exception from the lookup or from a cancel ends
		''' the loop and is stored as an error.
		''' </summary>
		Public Function CancelOrdersInOrderListBySymbol(AccountID As String, symbol As String, CancelRootOrder As Boolean) As garleDor.Response.BasicResponse Implements garleDor.Interfaces.IAddInOrderApplicationInterface.CancelOrdersInOrderListBySymbol

			Dim resp As New garleDor.Response.BasicResponse

			Try

				Dim orders = GetOrderListUsingFunction(AccountID, Function(o) o.symbol = symbol)

				For Each o In orders
					resp.Errors.Add(CancelOrder(o, CancelRootOrder).Errors)
				Next


			Catch ex As Exception
				resp.Errors.Add(ex)
			End Try

			Return resp
		End Function


		''' <summary>
		''' Removes every cancelled entry from the account's order list. The catch block is empty
		''' and the Sub returns nothing, so the caller gets no signal when a step fails.
		''' </summary>
		Public Sub ClearCanceledOrders(accountID As String) Implements garleDor.Interfaces.IAddInOrderApplicationInterface.ClearCanceledOrders

			Try


				' ToList fixes the matching set before any entry is flagged.
				Dim l As List(Of OrderList) = GetOrderListUsingFunction(accountID, Function(o) o.orderStatus = OrderBase.EnumOrderStatus.Cancelled).ToList

				l.ForEach(Sub(f) f.MarkForRemoval())

				Master.DataManager.PoolOfOrderList(accountID).Items.RemoveAllMarkedForRemoval()
				' Runs after the removal, so the end-of-update notification reflects the pool with
				' the flagged entries already gone.
				Master.DataManager.PoolOfOrderList(accountID).Items.NotifyEndUpdate()

			Catch ex As Exception

			End Try

		End Sub

		''' <summary>
		''' Default cancel path, which always requests the root order too by passing True.
		''' </summary>
		Public Function CancelOrderInOrderListByOrderID(AccountID As String, OrderID As String) As garleDor.Response.BasicResponse Implements garleDor.Interfaces.IAddInOrderApplicationInterface.CancelOrderInOrderListByOrderID
			Return CancelOrderInOrderListByOrderIDWithRootOption(AccountID, OrderID, True)


		End Function


		''' <summary>
		''' Forwards an order event to the Linx host, wrapping the order in a GenericResponse, and
		''' does so only when the host has listeners. Event types other than the three handled cases
		''' send nothing.
		''' </summary>
		Private Sub ExecuteApplicationEventTracking(order As OrderList, eventType As LinxClientCallBackEvent.EnumEventType)
			If Master.Applications.Linx.Host.HasEventListeners Then
				Dim r As New garleDor.Response.GenericResponse(Of OrderList)
				r.Data = order

				Select Case eventType
					Case LinxClientCallBackEvent.EnumEventType.OrderCancelled
						Master.Applications.Linx.Host.Send_OrderCancelledEvent(r)
					Case LinxClientCallBackEvent.EnumEventType.OrderRejected
						Master.Applications.Linx.Host.Send_OrderRejectedEvent(r)
					Case LinxClientCallBackEvent.EnumEventType.OrderPlaced
						Master.Applications.Linx.Host.Send_OrderPlacedEvent(r)
				End Select


			End If
		End Sub

		''' <summary>
		''' Places each order in list order and collects every PlaceOrder result into one response
		''' through AddResult. A Nothing list adds an error, while an empty list returns a response
		''' with no results.
		''' </summary>
		Public Function PlaceOrders(o As List(Of Abstracts.Order)) As garleDor.Response.GenericResponse(Of Abstracts.Order)

			Dim resp As New garleDor.Response.GenericResponse(Of Abstracts.Order)

			Try

				If o Is Nothing Then

					resp.Errors.Add("Orders list was empty")

				Else

					o.ForEach(
						Sub(f)

							resp.AddResult(PlaceOrder(f))
						End Sub
					)

				End If

			Catch ex As Exception
				resp.Errors.Add(ex)
			End Try

			Return resp

		End Function

		''' <summary>
		''' Empties the account's order list pool whatever each order's status. A failure is
		''' returned as a response built from the exception.
		''' </summary>
		Public Function ClearOrdersListPerAccount(accountID As String) As garleDor.Response.BasicResponse Implements garleDor.Interfaces.IAddInOrderApplicationInterface.ClearOrdersListPerAccount

			Try


				Master.DataManager.PoolOfOrderList(accountID).Items.Clear()


				Return New garleDor.Response.BasicResponse

			Catch ex As Exception
				Return New garleDor.Response.BasicResponse(ex)

			End Try

		End Function

		''' <summary>
		''' Fetches from the data manager the dictionary of every OrderList pool, keyed by string,
		''' and clears each pool in turn. If an exception occurs part-way, the pools visited before
		''' it stay cleared.
		''' </summary>
		Public Function ClearOrdersListForAllAccounts() As garleDor.Response.BasicResponse Implements garleDor.Interfaces.IAddInOrderApplicationInterface.ClearOrdersListForAllAccounts

			Try


				Dim AllOrderListsForAllAccounts As Dictionary(Of String, DataPool) = Master.DataManager(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.OrderList)

				AllOrderListsForAllAccounts.ForEach(Sub(p)

														p.Value.Items.Clear()

													End Sub)

				Return New garleDor.Response.BasicResponse

			Catch ex As Exception
				Return New garleDor.Response.BasicResponse(ex)

			End Try


		End Function

		''' <summary>
		''' Interface wrapper that passes straight to GetRootOrder.
		''' </summary>
		Public Function GetRootOrderPerAssociatedOrder(e As Abstracts.Order) As Abstracts.Order Implements garleDor.Interfaces.IAddInOrderApplicationInterface.GetRootOrderPerAssociatedOrder
			Return GetRootOrder(e)
		End Function



		''' <summary>
		''' Builds a Day market order from the arguments and sends it through PlaceOrder. No limit
		''' or stop price is set.
		''' </summary>
		Public Function PlaceMarketOrder(AccountID As String, Symbol As String, qty As Integer, t As OrderBase.enumOrderAction) As garleDor.Response.GenericResponse(Of Abstracts.Order) Implements garleDor.Interfaces.IAddInOrderApplicationInterface.PlaceMarketOrder
			Dim o As New Abstracts.Order

			o.accountID = AccountID
			o.symbol = Symbol
			o.orderedQuantity = qty
			o.priceType = OrderBase.EnumPriceType.Market
			o.orderAction = t
			o.orderTerm = OrderBase.EnumOrderTerm.Day

			Return PlaceOrder(o)


		End Function

		''' <summary>
		''' Same as the market variant, but with the Limit price type and the given limit price.
		''' </summary>
		Public Function PlaceLimitOrder(AccountID As String, Symbol As String, qty As Integer, LimitPrice As Decimal, t As OrderBase.enumOrderAction) As garleDor.Response.GenericResponse(Of Abstracts.Order) Implements garleDor.Interfaces.IAddInOrderApplicationInterface.PlaceLimitOrder
			Dim o As New Abstracts.Order

			o.accountID = AccountID
			o.symbol = Symbol
			o.orderedQuantity = qty
			o.limitPrice = LimitPrice
			o.priceType = OrderBase.EnumPriceType.Limit
			o.orderAction = t
			o.orderTerm = OrderBase.EnumOrderTerm.Day

			Return PlaceOrder(o)
		End Function

		''' <summary>
		''' Sets both the limit price and the stop price with the StopLimit type. The prices are
		''' used as given, with no check of how they relate to each other.
		''' </summary>
		Public Function PlaceStopLimitOrder(AccountID As String, Symbol As String, qty As Integer, LimitPrice As Decimal, StopPrice As Decimal, t As OrderBase.enumOrderAction) As garleDor.Response.GenericResponse(Of Abstracts.Order) Implements garleDor.Interfaces.IAddInOrderApplicationInterface.PlaceStopLimitOrder
			Dim o As New Abstracts.Order

			o.accountID = AccountID
			o.symbol = Symbol
			o.orderedQuantity = qty
			o.limitPrice = LimitPrice
			o.stopPrice = StopPrice
			o.priceType = OrderBase.EnumPriceType.StopLimit
			o.orderAction = t
			o.orderTerm = OrderBase.EnumOrderTerm.Day

			Return PlaceOrder(o)
		End Function

		''' <summary>
		''' Cancels the account's orders by age. The age is CurerntTime minus either the placement
		''' time or the last fill date, as chosen by OrderTime, and it is compared with the age
		''' argument using operator t. Example: now 14:00, placed 13:30, age 20 minutes, MoreThan:
		''' 30 &gt; 20, so the order is cancelled. ToList fixes the set before any cancel runs.
		''' </summary>
		Public Function CancelByAge(accountID As String, CurerntTime As Date, age As TimeSpan, t As CommonShared.EnumOperatorTypes_One_Operator, OrderTime As garleDor.Abstracts.CommonShared.EnumOrderTimeSelector) As garleDor.Response.BasicResponse Implements garleDor.Interfaces.IAddInOrderApplicationInterface.CancelByAge

			Dim responses = (From k In GetOrderList(accountID).Where(
				Function(n)

					' An operator value that matches no Case leaves the lambda without a Return,
					' which yields False, so the order is not selected.
					Select Case t

						Case garleDor.Abstracts.CommonShared.EnumOperatorTypes_One_Operator.MoreThan

							If OrderTime = garleDor.Abstracts.CommonShared.EnumOrderTimeSelector.OrderPlaceTime Then
								Return CurerntTime.Subtract(DirectCast(n, OrderList).OrderPlacedTime) > age
							Else
								Return CurerntTime.Subtract(DirectCast(n, OrderList).getLastFillDate) > age
							End If


						' Equals compares TimeSpans exactly, so it matches only when the
						' difference equals the age to the tick.
						Case garleDor.Abstracts.CommonShared.EnumOperatorTypes_One_Operator.equals
							If OrderTime = garleDor.Abstracts.CommonShared.EnumOrderTimeSelector.OrderPlaceTime Then
								Return CurerntTime.Subtract(DirectCast(n, OrderList).OrderPlacedTime) = age
							Else
								Return CurerntTime.Subtract(DirectCast(n, OrderList).getLastFillDate) = age
							End If


						Case garleDor.Abstracts.CommonShared.EnumOperatorTypes_One_Operator.LessThan

							If OrderTime = garleDor.Abstracts.CommonShared.EnumOrderTimeSelector.OrderPlaceTime Then
								Return CurerntTime.Subtract(DirectCast(n, OrderList).OrderPlacedTime) < age
							Else
								Return CurerntTime.Subtract(DirectCast(n, OrderList).getLastFillDate) < age
							End If

					End Select


				End Function
			).ToList Select CancelOrderInOrderList(k)).ToList

			' Gathers the error collections of every cancel into one BasicResponse.
			Return New garleDor.Response.BasicResponse(responses.Select(Function(o) o.Errors).ToList)


		End Function

		''' <summary>
		''' Cancels the account's orders whose distance from the current quote satisfies operator t
		''' against PriceDiff. The quote side comes from From: the ask, the bid, the last price, or
		''' the average from Quote.GetAvgPrice. The order side comes from OrderPriceType: the limit
		''' price, or the stop price for any other value.
		''' </summary>
		Public Function CancelByPrice(accountID As String, PriceDiff As Decimal, [From] As Abstracts.CommonShared.EnumQuotePriceType, t As CommonShared.EnumOperatorTypes_One_Operator, OrderPriceType As CommonShared.EnumOrderPriceType) As garleDor.Response.BasicResponse Implements garleDor.Interfaces.IAddInOrderApplicationInterface.CancelByPrice

			' Reassigned for each order inside the filter, so this initial instance is replaced
			' before any comparison uses it.
			Dim LastQuote As New Abstracts.Quote

			Dim responses = (From k In GetOrderList(accountID).Where(Function(n)
				' Orders with no symbol or no quote are left alone, as are orders whose quote has
				' a last price of zero.
				If n.symbol IsNot Nothing Then

					' The quote is fetched for each order, so orders that share a symbol each
					' perform their own lookup.
					LastQuote = Master.Applications.Data.Quote(n.symbol)


					If Not LastQuote Is Nothing Then

						' A zero last price excludes the order even when the ask, bid or average
						' price would be the one compared.
						If LastQuote.LastPrice.ConvertToDecimal() = 0 Then
							Return False
						End If


						' The distance is the quote price minus the order price, signed. Example:
						' Ask 10.50, limit 10.00, PriceDiff 0.25: 0.50 > 0.25, so MoreThan selects
						' it. An order priced above the quote gives a negative distance. In the
						' Equals branch the test is =, so only a distance of exactly PriceDiff
						' matches.
						Select Case t

							Case Abstracts.CommonShared.EnumOperatorTypes_One_Operator.Equals

								If OrderPriceType = CommonShared.EnumOrderPriceType.LimitPrice Then

									Select Case [From]

										Case CommonShared.EnumQuotePriceType.Ask
											Return (LastQuote.Ask - DirectCast(n, Abstracts.Order).limitPrice.ConvertToDecimal) = PriceDiff

										Case CommonShared.EnumQuotePriceType.AvgPrice
											Return (Quote.GetAvgPrice(LastQuote) - DirectCast(n, Abstracts.Order).limitPrice.ConvertToDecimal = PriceDiff)

										Case CommonShared.EnumQuotePriceType.Bid
											Return (LastQuote.Bid - DirectCast(n, Abstracts.Order).limitPrice.ConvertToDecimal = PriceDiff)

										Case CommonShared.EnumQuotePriceType.LastPrice
											Return (LastQuote.LastPrice - DirectCast(n, Abstracts.Order).limitPrice.ConvertToDecimal = PriceDiff)

									End Select

								Else

									' Any OrderPriceType other than LimitPrice compares against
									' the stop price.
									Select Case [From]

										Case CommonShared.EnumQuotePriceType.Ask
											Return (LastQuote.Ask - DirectCast(n, Abstracts.Order).stopPrice.ConvertToDecimal = PriceDiff)

										Case CommonShared.EnumQuotePriceType.AvgPrice
											Return (Quote.GetAvgPrice(LastQuote) - DirectCast(n, Abstracts.Order).stopPrice.ConvertToDecimal = PriceDiff)

										Case CommonShared.EnumQuotePriceType.Bid
											Return (LastQuote.Bid - DirectCast(n, Abstracts.Order).stopPrice.ConvertToDecimal = PriceDiff)

										Case CommonShared.EnumQuotePriceType.LastPrice
											Return (LastQuote.LastPrice - DirectCast(n, Abstracts.Order).stopPrice.ConvertToDecimal = PriceDiff)

									End Select

								End If

							Case Abstracts.CommonShared.EnumOperatorTypes_One_Operator.MoreThan

								If OrderPriceType = CommonShared.EnumOrderPriceType.LimitPrice Then

									Select Case [From]

										Case CommonShared.EnumQuotePriceType.Ask
											Return (LastQuote.Ask - DirectCast(n, Abstracts.Order).limitPrice.ConvertToDecimal > PriceDiff)

										Case CommonShared.EnumQuotePriceType.AvgPrice
											Return (Quote.GetAvgPrice(LastQuote) - DirectCast(n, Abstracts.Order).limitPrice.ConvertToDecimal > PriceDiff)

										Case CommonShared.EnumQuotePriceType.Bid
											Return (LastQuote.Bid - DirectCast(n, Abstracts.Order).limitPrice.ConvertToDecimal > PriceDiff)

										Case CommonShared.EnumQuotePriceType.LastPrice
											Return (LastQuote.LastPrice - DirectCast(n, Abstracts.Order).limitPrice.ConvertToDecimal > PriceDiff)

									End Select

								Else

									Select Case [From]

										Case CommonShared.EnumQuotePriceType.Ask
											Return (LastQuote.Ask - DirectCast(n, Abstracts.Order).stopPrice.ConvertToDecimal > PriceDiff)

										Case CommonShared.EnumQuotePriceType.AvgPrice
											Return (Quote.GetAvgPrice(LastQuote) - DirectCast(n, Abstracts.Order).stopPrice.ConvertToDecimal > PriceDiff)

										Case CommonShared.EnumQuotePriceType.Bid
											Return (LastQuote.Bid - DirectCast(n, Abstracts.Order).stopPrice.ConvertToDecimal > PriceDiff)

										Case CommonShared.EnumQuotePriceType.LastPrice
											Return (LastQuote.LastPrice - DirectCast(n, Abstracts.Order).stopPrice.ConvertToDecimal > PriceDiff)

									End Select

								End If


							Case Abstracts.CommonShared.EnumOperatorTypes_One_Operator.LessThan

								If OrderPriceType = CommonShared.EnumOrderPriceType.LimitPrice Then

									Select Case [From]

										Case CommonShared.EnumQuotePriceType.Ask
											Return (LastQuote.Ask - DirectCast(n, Abstracts.Order).limitPrice.ConvertToDecimal < PriceDiff)

										Case CommonShared.EnumQuotePriceType.AvgPrice
											Return (Quote.GetAvgPrice(LastQuote) - DirectCast(n, Abstracts.Order).limitPrice.ConvertToDecimal < PriceDiff)

										Case CommonShared.EnumQuotePriceType.Bid
											Return (LastQuote.Bid - DirectCast(n, Abstracts.Order).limitPrice.ConvertToDecimal < PriceDiff)

										Case CommonShared.EnumQuotePriceType.LastPrice
											Return (LastQuote.LastPrice - DirectCast(n, Abstracts.Order).limitPrice.ConvertToDecimal < PriceDiff)

									End Select

								Else

									Select Case [From]

										Case CommonShared.EnumQuotePriceType.Ask
											Return (LastQuote.Ask - DirectCast(n, Abstracts.Order).stopPrice.ConvertToDecimal < PriceDiff)

										Case CommonShared.EnumQuotePriceType.AvgPrice
											Return (Quote.GetAvgPrice(LastQuote) - DirectCast(n, Abstracts.Order).stopPrice.ConvertToDecimal < PriceDiff)

										Case CommonShared.EnumQuotePriceType.Bid
											Return (LastQuote.Bid - DirectCast(n, Abstracts.Order).stopPrice.ConvertToDecimal < PriceDiff)

										Case CommonShared.EnumQuotePriceType.LastPrice
											Return (LastQuote.LastPrice - DirectCast(n, Abstracts.Order).stopPrice.ConvertToDecimal < PriceDiff)

									End Select

								End If


						End Select


					Else

						Return False

					End If


				Else

					Return False

				End If


			End Function
			).ToList Select CancelOrderInOrderList(k)).ToList

			' Receives one error collection per cancelled order; orders the filter rejected add
			' nothing.
			Return New garleDor.Response.BasicResponse(responses.Select(Function(o) o.Errors).ToList)


		End Function


	End Class

End Namespace
