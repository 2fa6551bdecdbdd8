' Cancels or deactivates trading orders in bulk for a strategy utility add-in, choosing which
' orders by the mode in the input. GetData validates the input and reads the associated order's
' account. It then either cancels every order on that account, or resolves the root order leg and
' works from it: it cancels the root, marks the associated order as deactivated, or gathers legs
' from the root's order history, the account's order list or the order queue and cancels each one
' the input permits. Errors from each cancel call collect in a single output, and success is
' reported when none were collected or the input says to ignore them.
Imports garleDor.Response
Imports garleDor.Abstracts
Imports garleDor.Addin

<Serializable()> _
Public NotInheritable Class Cancel_Manager_Simple
    Inherits StrategyUtilityBase

    ''' <summary>
    ''' Supplies the host with the add-in's title, description, add-in type, version and release
    ''' information; a new object is built on every read.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get
            Return New AddinClassInfo With {.Title = "[i] Cancel Manager", .Description = "Systematically cancels orders based on various criteria!", .UniqueGUID = "3D97824B-B3BF-4ACC-85B8-16422434494D", .AddinType = AddinClassInfo.EnumAddinType.MassOrderOperation_Utility, .Version = 1, .Released = New Date(2016, 7, 20)}
        End Get
    End Property


    ''' <summary>
    ''' Runs the cancel operation chosen by e.Mode and returns the collected errors, plus a success
    ''' status item when the final check passes.
    ''' </summary>
    Public Function GetData(ByVal e As Cancel_Manager_SimpleInput) As StrategyUtilityOutput

        Dim output As New StrategyUtilityOutput


        If Not e.IsValid Then
            ' Replaces any errors with the input's own, and the next line adds a generic message
            ' so that invalid input never comes back with an empty error list; this early return
            ' also skips the Ignore_Errors check at the end.
            output.Errors.Clear() : output.Errors.Add(e.Errors)
            If Not output.Errors.HasErrors Then output.Errors.Add("Check input")
            Return output
        Else
            ' Every mode that filters by account compares against this account, taken from the
            ' associated order rather than from the root leg.
            Dim _associtedaccountid = e.AssociatedOrderInfo.AssociatedOrder.accountID

            ' The result is reused for each cancel call, and only its errors are copied into the
            ' output.
            Dim lastresult As New BasicResponse

            Select Case e.Mode

                Case Cancel_Manager_SimpleInput.EnumActivityMode.Cancel_All_Open_Orders_Per_Associated_Account
                    ' This is the only mode that needs no root leg, so it runs before the root
                    ' lookup.
                    lastresult = e.garleDor.Order.CancelAllOrders(_associtedaccountid)

                    If lastresult.Errors.Any Then output.Errors.Add(lastresult.Errors)

                Case Else


            #Region "get root leg"

                    Dim rootleg = e.garleDor.Order.GetAssociatedRootOrder(e.AssociatedOrderInfo)

                    If rootleg Is Nothing Then
                        output.Errors.Add("Can't capture root order leg")
                        ' Leaves the outer Select, so the final check sees this error and reports
                        ' failure unless Ignore_Errors is set.
                        Exit Select
                    End If

            #End Region

                    Select Case e.Mode

                        Case Cancel_Manager_SimpleInput.EnumActivityMode.Cancel_Associated_Root_Order

                            ' Nothing is cancelled and no error is added when the input refuses
                            ' the root leg.
                            If e.CanCancel(rootleg) Then
                                lastresult = e.garleDor.Order.CancelOrderInOrderQueue(rootleg)
                                If lastresult.Errors.Any Then output.Errors.Add(lastresult.Errors)
                            End If

                        Case Cancel_Manager_SimpleInput.EnumActivityMode.Deactivate_Order_Leg
                            ' Changes the price type on the associated order object in place and
                            ' makes no cancel call, so this mode always ends in success.
                            e.AssociatedOrderInfo.AssociatedOrder.priceType = OrderBase.EnumPriceType.Deactivate_Order_Leg

                        Case Else

                            Dim legstocancel As New List(Of OrderBase)

                            ' The mode is taken from the enum member's name, so
                            ' Cancel_All_Buy_Orders_In_Orders_List gives True and the matching
                            ' _In_Orders_Queue member gives False; renaming a member changes which
                            ' cancel call is used.
                            Dim usingorderlist As Boolean = e.Mode.ToString.EndsWith("In_Orders_List")

                            Select Case e.Mode

                                Case Cancel_Manager_SimpleInput.EnumActivityMode.Cancel_All_Associated_Buy_Orders_In_Orders_List
                                    ' Associated list modes search only the root's OrderHistory
                                    ' and keep legs that can be cancelled and belong to the
                                    ' associated account.
                                    legstocancel = rootleg.OrderHistory.Where(Function(x) x.IsEnteringTrade AndAlso x.CanCancel AndAlso x.accountID = _associtedaccountid).Cast(Of OrderBase).ToList

                                Case Cancel_Manager_SimpleInput.EnumActivityMode.Cancel_All_Associated_Sell_Orders_In_Orders_List
                                    legstocancel = rootleg.OrderHistory.Where(Function(x) x.IsExitingTrade AndAlso x.CanCancel AndAlso x.accountID = _associtedaccountid).Cast(Of OrderBase).ToList

                                Case Cancel_Manager_SimpleInput.EnumActivityMode.Cancel_All_Buy_Orders_In_Orders_List
                                    ' These list modes take every cancellable order in the
                                    ' account's order list, not just legs related to the root.
                                    legstocancel = e.garleDor.Order.GetOrderList(rootleg.accountID).Where(Function(o) o.CanCancel AndAlso o.IsEnteringTrade).Select(Function(o) o).Cast(Of OrderBase).ToList

                                Case Cancel_Manager_SimpleInput.EnumActivityMode.Cancel_All_Sell_Orders_In_Orders_List
                                    legstocancel = e.garleDor.Order.GetOrderList(rootleg.accountID).Where(Function(o) o.CanCancel AndAlso o.IsExitingTrade).Select(Function(o) o).Cast(Of OrderBase).ToList

                                Case Cancel_Manager_SimpleInput.EnumActivityMode.Cancel_All_Associated_Buy_Or_Sell_Orders_In_Orders_List
                                    legstocancel = rootleg.OrderHistory.Where(Function(x) x.CanCancel AndAlso x.accountID = _associtedaccountid).Cast(Of OrderBase).ToList

                                Case Cancel_Manager_SimpleInput.EnumActivityMode.Cancel_All_Associated_Buy_Orders_In_Orders_Queue
                                    ' Queue modes that follow the history collect order IDs there
                                    ' first, then pick the queue entries whose orderId is among
                                    ' them.
                                    Dim orderguidshist = rootleg.OrderHistory.Where(Function(x) x.IsEnteringTrade AndAlso x.CanCancel AndAlso x.accountID = _associtedaccountid).Select(Function(o) o.orderId).ToList

                                    legstocancel = e.garleDor.Order.GetOrderQueueUsingFunction(_associtedaccountid, Function(o) orderguidshist.Contains(o.orderId)).Cast(Of OrderBase).ToList

                                Case Cancel_Manager_SimpleInput.EnumActivityMode.Cancel_All_Associated_Sell_Orders_In_Orders_Queue
                                    Dim orderguidshist = rootleg.OrderHistory.Where(Function(x) x.IsExitingTrade AndAlso x.CanCancel AndAlso x.accountID = _associtedaccountid).Select(Function(o) o.orderId).ToList

                                    legstocancel = e.garleDor.Order.GetOrderQueueUsingFunction(_associtedaccountid, Function(o) orderguidshist.Contains(o.orderId)).Cast(Of OrderBase).ToList


                                Case Cancel_Manager_SimpleInput.EnumActivityMode.Cancel_All_Buy_Orders_In_Orders_Queue
                                    legstocancel = e.garleDor.Order.GetOrderQueueUsingFunction(_associtedaccountid, Function(o) o.CanCancel AndAlso o.IsEnteringTrade).Cast(Of OrderBase).ToList

                                Case Cancel_Manager_SimpleInput.EnumActivityMode.Cancel_All_Sell_Orders_In_Orders_Queue
                                    legstocancel = e.garleDor.Order.GetOrderQueueUsingFunction(_associtedaccountid, Function(o) o.CanCancel AndAlso o.IsExitingTrade).Cast(Of OrderBase).ToList

                                Case Cancel_Manager_SimpleInput.EnumActivityMode.Cancel_All_Associated_Buy_Or_Sell_Orders_In_Orders_Queue
                                    Dim orderguidshist = rootleg.OrderHistory.Where(Function(x) (x.IsEnteringTrade OrElse x.IsExitingTrade) AndAlso x.CanCancel AndAlso x.accountID = _associtedaccountid).Select(Function(o) o.orderId).ToList

                                    legstocancel = e.garleDor.Order.GetOrderQueueUsingFunction(_associtedaccountid, Function(o) orderguidshist.Contains(o.orderId)).Cast(Of OrderBase).ToList

                                Case Cancel_Manager_SimpleInput.EnumActivityMode.Cancel_All_Non_Associated_Orders_In_Orders_Queue
                                    ' Keeps queued orders that are neither the root itself nor
                                    ' legs whose RootOrderGUID points at the root.
                                    legstocancel = e.garleDor.Order.GetOrderQueueUsingFunction(_associtedaccountid, Function(o) o.CanCancel AndAlso o.ItemGUID <> rootleg.ItemGUID AndAlso o.RootOrderGUID <> rootleg.ItemGUID).Cast(Of OrderBase).ToList

                            End Select

                            ' An empty selection, including modes that no case above handles, is
                            ' recorded as an error; that error also stops the optional root cancel
                            ' below.
                            If legstocancel IsNot Nothing AndAlso legstocancel.Count > 0 Then
                                If usingorderlist Then
                                    legstocancel.ForEach(Sub(leg)
                                                             If e.CanCancel(leg) Then
                                                                 ' Order-list cancels go by account and orderId with
                                                                 ' the root option off, while queue cancels go by
                                                                 ' ItemGUID. Each leg is checked by the input first,
                                                                 ' and a failed leg does not stop the rest.
                                                                 lastresult = e.garleDor.Order.CancelOrderInOrderListByOrderIDWithRootOption(leg.accountID, leg.orderId, False)
                                                                 If lastresult.Errors.Any Then output.Errors.Add(lastresult.Errors)
                                                             End If
                                                         End Sub)
                                Else
                                    legstocancel.ForEach(Sub(leg)
                                                             If e.CanCancel(leg) Then
                                                                 lastresult = e.garleDor.Order.CancelOrderInOrderQueueByOrderID(leg.accountID, leg.ItemGUID)
                                                                 If lastresult.Errors.Any Then output.Errors.Add(lastresult.Errors)
                                                             End If
                                                         End Sub)
                                End If
                            Else
                                output.Errors.Add("No Orders to process")
                            End If

                            ' The root is cancelled only after every leg was cancelled without any
                            ' error, so a single failed leg leaves the root in place.
                            If e.Cancel_Root_Order AndAlso Not output.Errors.Any AndAlso e.CanCancel(rootleg) Then
                                lastresult = e.garleDor.Order.CancelOrderInOrderQueue(rootleg)
                                If lastresult.Errors.Any Then output.Errors.Add(lastresult.Errors)
                            End If

                    End Select

            End Select

        End If

        ' Ignore_Errors discards every error collected after validation and reports success
        ' anyway.
        If Not output.Errors.HasErrors OrElse e.Ignore_Errors Then
            output.Errors.Clear()
            output.Add(New StrategyUtilityItemStatus(True))
        End If

        Return output

    End Function

End Class
