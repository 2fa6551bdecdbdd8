' Builds and runs cancel commands for the legs of the root order behind a strategy utility's
' associated order. GetData finds that root order and narrows its order history in three passes:
' cancellable status, entry or exit scope, and which legs to target relative to the current leg.
' It then cancels each remaining leg and, when the input allows, the root itself. Every targeted
' leg id goes into a StrategyUtilityOrderCancelCommands object, which is added to the output along
' with any errors the cancel calls return. If there is no root order, or nothing is left to
' cancel, the output carries only an error message.
Imports garleDor.Interfaces
Imports garleDor.Utility
Imports garleDor.Attributes
Imports garleDor.Rules
Imports garleDor.Abstracts
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Addin

<Serializable()>
Public NotInheritable Class OrderCancelCommands
    Inherits StrategyUtilityBase

    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Dim i As New AddinClassInfo With {
                .Title = "[i] Cancel Manager - Advanced",
                .Description = "Directs order leg to execute specific cancel commands."
            }
            i.UniqueGUID = "A476F26D-5E60-4DE5-A44D-DE08157BD9DT"
            i.AddinType = AddinClassInfo.EnumAddinType.StrategyUtility
            i.QuickInfoURL = "http://docs.example/DataWarehouse/Help/Manual/05_Working_With_garleDor/_Strategies/Strategy_Reference/Strategy_Utility/20_Order_Cancel_Commands.htm"
            i.Version = 2
            i.Released = New Date(2016, 3, 11)
            Return i
        End Get
    End Property

   

#Region "Get Data"

    Public Function GetData(e As OrderCancelCommandsInput) As StrategyUtilityOutput
        Dim o As New StrategyUtilityOutput

        ' A Nothing result here skips all filtering and ends in the "No Parent order found" error.
        Dim RootOrder As Order = e.garleDor.Order.GetAssociatedRootOrder(e.AssociatedOrderInfo)

        If RootOrder IsNot Nothing Then


            Dim cmds As New StrategyUtilityOrderCancelCommands()

            ' The first pass keeps only legs with CanCancel set whose status matches
            ' Target_Order_Status. Any accepts every cancellable leg, and a status case that does
            ' not match falls through to Return False.
            Dim Legs As List(Of OrderHistoryReference) = RootOrder.OrderHistory.Where(Function(x)
                                                                                          If x.CanCancel Then
                                                                                              Select Case e.Target_Order_Status
                                                                                                  Case OrderCancelCommandsInput.EnumLegStatus.Any
                                                                                                      Return True
                                                                                                  Case OrderCancelCommandsInput.EnumLegStatus.Open_Orders
                                                                                                      If x.orderStatus = Order.EnumOrderStatus.ok_open_market_order Then
                                                                                                          Return True
                                                                                                      End If
                                                                                                  Case OrderCancelCommandsInput.EnumLegStatus.Queued_Order
                                                                                                      If x.orderStatus = Order.EnumOrderStatus.ok_next_market_order Then
                                                                                                          Return True
                                                                                                      End If
                                                                                                  ' Partially_Filled matches only legs whose status is
                                                                                                  ' partially_filled_cancel_pending.
                                                                                                  Case OrderCancelCommandsInput.EnumLegStatus.Partially_Filled
                                                                                                      If x.orderStatus = Order.EnumOrderStatus.partially_filled_cancel_pending Then
                                                                                                          Return True
                                                                                                      End If
                                                                                              End Select
                                                                                          End If
                                                                                          Return False
                                                                                      End Function).ToList
            ' Any_Type has no case here, so it keeps both entering and exiting legs. The Count
            ' guard skips further filtering once the list is already empty.
            If Legs.Count > 0 Then
                Select Case e.Scope
                    Case OrderCancelCommandsInput.EnumTargetedLegScope.Entry_Orders
                        Legs = Legs.Where(Function(x) x.IsEnteringTrade).ToList
                    Case OrderCancelCommandsInput.EnumTargetedLegScope.Exiting_Orders
                        Legs = Legs.Where(Function(x) x.IsExitingTrade).ToList
                End Select
            End If
            ' Current_Leg_And_All_Others has no case and keeps every leg, and matching is by
            ' ItemGUID against the associated order. Example: with legs A (open, entering,
            ' current), B (queued, exiting) and C (open, exiting), Open_Orders leaves A and C,
            ' Exiting_Orders leaves C, and Others_Excluding_Current_Leg keeps C.
            If Legs.Count > 0 Then
                Select Case e.Target_Leg_Type
                    Case OrderCancelCommandsInput.EnumTargetedLegType.Current_Leg_Only
                        Legs = Legs.Where(Function(x) x.ItemGUID = e.AssociatedOrderInfo.AssociatedOrder.ItemGUID).ToList
                    Case OrderCancelCommandsInput.EnumTargetedLegType.Others_Excluding_Current_Leg
                        Legs = Legs.Where(Function(x) x.ItemGUID <> e.AssociatedOrderInfo.AssociatedOrder.ItemGUID).ToList
                End Select
            End If

            ' With no legs left, work still goes ahead when CanCancelRootOrder agrees. That needs
            ' a cancellable root, the fill condition met, and a Cancel_Type of
            ' cancel_queued_and_open_order.
            If Legs.Count > 0 OrElse e.CanCancelRootOrder(RootOrder) Then
                cmds = New StrategyUtilityOrderCancelCommands(e.Cancel_Type, e.Special_Cancel_Order_Conditions, RootOrder.ItemGUID)
                Dim baseResponse As New garleDor.Response.BasicResponse

                ' Each id is added to cmds before its cancel call, so a leg whose cancel fails is
                ' still listed. An error on one leg does not stop the loop, and errors from every
                ' leg accumulate in o.Errors.
                For Each leg In Legs
                    cmds.Add(leg.orderId)
                    baseResponse = e.garleDor.Order.CancelOrderInOrderListByOrderIDWithRootOption(RootOrder.accountID, leg.orderId, False)
                    If baseResponse.Errors.Any Then
                        o.Errors.Add(baseResponse.Errors)
                    End If
                Next

                ' Any error from a leg leaves the root order in place, and so does a fill on the
                ' root under only_if_no_percent_filled. Cancel_Type does not gate this call.
                If e.Cancel_Root_Order AndAlso Not o.Errors.Any AndAlso (e.Special_Cancel_Order_Conditions <> StrategyUtilityOrderCancelCommands.enumSpecializedCancelOrderActionConditions.only_if_no_percent_filled OrElse Not RootOrder.HasFilledOrders) Then   'only cancel root if their are no errors...;
                    baseResponse = e.garleDor.Order.CancelOrderInOrderQueue(RootOrder)
                    If baseResponse.Errors.Any Then
                        o.Errors.Add(baseResponse.Errors)
                    End If
                End If
                baseResponse = Nothing
                ' The commands are added to the output even when some cancel calls returned
                ' errors.
                o.Add(cmds)
            Else
                o.Errors.Add("Nothing to cancel at this time.")
            End If
        Else
            o.Errors.Add("Nothing to cancel. No Parent order found")
        End If

        Return o
    End Function

#End Region
End Class
