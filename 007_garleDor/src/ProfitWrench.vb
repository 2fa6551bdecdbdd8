' Computes a staged, profit-locking stop price for exit legs and reports a stop-out when a stage
' says price has crossed it. GetDataShared first settles a quote and an entry price from one of
' three sources: the associated order's entry, an order data point for the portfolio, or the first
' account position for the symbol. It then checks whether the stage that set the previous stop has
' been stopped out; if not, it picks the active stage and asks that stage for a minimum stop,
' which becomes TriggerPrice. Entry price, last stop, last stage and ATR persist between calls in
' the input's Session store. Failures are returned in Output.Errors rather than thrown.
Imports garleDor.Addin
Imports garleDor.Abstracts
Imports garleDor.Data
Imports System.ComponentModel.DataAnnotations

<Serializable>
Public NotInheritable Class ProfitWrenchTriggerOutput
    Inherits TriggerOutput
    Public Sub New()
        MyBase.New()
    End Sub

    Private _TriggerPrice As Decimal
    ''' <summary>
    ''' Written only when a stage has produced a stop without errors; otherwise the output carries
    ''' an error and this stays at the Decimal default of zero.
    ''' </summary>
    Public Property TriggerPrice() As Decimal
        Get
            Return _TriggerPrice
        End Get
        Set(value As Decimal)
            _TriggerPrice = value
        End Set
    End Property

End Class

<Serializable>
Public NotInheritable Class ProfitWrench
    Inherits TriggerBase


    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get
            Dim t As New AddinClassInfo With {.Title = "[i] Profit Wrench", .Description = "Special profit locking stop utilizing multiple stages and triggers to trap profit. This trigger is only for use with exiting orders."}
            t.UniqueGUID = "C18CBDA6-B6B5-45B0-A93D-15C664E372FB"
            t.AddinType = AddinClassInfo.EnumAddinType.Trigger_Class
            t.Released = #2/22/2014#
            t.QuickInfoURL = "http://help.tradingplatform.example/Manual/Strategies/Strategy_Reference/Triggers/20_Profit_Wrench.htm"
            Return t
        End Get
    End Property

    ''' <summary>
    ''' Excludes only Order_Leg_Only legs, so every other leg type can use this trigger.
    ''' </summary>
    Public Overrides Function Triggers(e As EnumOrderLegType) As Boolean
        Return e <> EnumOrderLegType.Order_Leg_Only
    End Function

    ''' <summary>
    ''' The instance method delegates to the shared one, so the same logic can run without an
    ''' instance.
    ''' </summary>
    Public Function GetData(e As ProfitWrenchInput) As ProfitWrenchTriggerOutput
        Return GetDataShared(e)
    End Function
    Public Shared Function GetDataShared(e As ProfitWrenchInput) As ProfitWrenchTriggerOutput
        Dim Output As New ProfitWrenchTriggerOutput
        ' When the input is invalid, its errors are copied over, and a generic message is added if
        ' there were none, so an invalid input always yields at least one error.
        If e.IsValid = False Then
            Output.Errors.Clear()
            Output.Errors.Add(e.Errors)
            If Output.Errors.HasErrors = False Then Output.Errors.Add("Check input")
            Return Output
        End If

        Dim Quote As Quote = Nothing
        ' Zero and False are the defaults on the first call; later calls reuse the values cached
        ' below.
        Dim EntryExecutedPrice As Decimal = e.Session("EntryExecutedPrice", 0)
        Dim ExecutedOrderWasSoldSHort As Boolean = e.Session("ExecutedOrderWasSoldSHort", False)

        Select Case e.Asset_Target
            ' The entry is resolved only while the cached value is zero, from AssociatedOrderInfo
            ' or else from the fetched order; it is written back even if still zero, so the lookup
            ' repeats on the next call.
            Case ProfitWrenchInput.EnumAssetTarget.Current_Order_Leg
                Quote = e.garleDor.Data.Quote(e.Symbol)
                If EntryExecutedPrice = 0 Then
                    If e.AssociatedOrderInfo.HasEntryInfo Then
                        EntryExecutedPrice = e.AssociatedOrderInfo.EntryExecutedPrice
                        ExecutedOrderWasSoldSHort = e.AssociatedOrderInfo.ExecutedOrderWasSoldSHort
                    Else
                        Dim AssociatedOrder As Abstracts.Order = e.garleDor.Order.GetAssociatedOrder(e.AssociatedOrderInfo)
                        If AssociatedOrder IsNot Nothing Then
                            EntryExecutedPrice = AssociatedOrder.ResponseExecutedPrice
                            ExecutedOrderWasSoldSHort = AssociatedOrder.ResponseWasSoldSHort
                        End If
                    End If
                    e.Session("EntryExecutedPrice") = EntryExecutedPrice
                    e.Session("ExecutedOrderWasSoldSHort") = ExecutedOrderWasSoldSHort
                End If
            ' Bid, last and ask are all set to the data point value, so whichever price a stage
            ' reads sees that value; entry is forced to zero and never cached for this target.
            Case ProfitWrenchInput.EnumAssetTarget.Portfolio
                Dim arg As New Arguments.OrderDataPointArgument With {.accountID = e.AssociatedOrderInfo.AssociatedOrder.accountID, .AssociatedOrder = e.AssociatedOrderInfo.AssociatedOrder, .Data_Point_Type = e.Portfolio_Value_Type}
                Dim ValueResponse = e.garleDor.Order.GetOrderDataPoint(arg)
                If ValueResponse.Errors.Any Then
                    Output.Errors.Add(ValueResponse.Errors)
                    Return Output
                End If
                Dim Value As Decimal = ValueResponse.Data
                Quote = e.garleDor.Data.Quote(e.Symbol).Copy
                Quote.bid = Value
                Quote.lastTrade = Value
                Quote.ask = Value
                EntryExecutedPrice = 0
                ExecutedOrderWasSoldSHort = False
            ' Takes the price paid on the first position for the account and symbol, treating the
            ' position as short when longOrShort is Short.
            Case ProfitWrenchInput.EnumAssetTarget.Avg_Price_Paid_Position_Per_Associated_Symbol
                Quote = e.garleDor.Data.Quote(e.Symbol)
                If EntryExecutedPrice = 0 Then
                    Dim Positions As List(Of AccountPosition) = e.garleDor.Order.GetAccountPositionsPerSymbol(e.AssociatedOrderInfo.AssociatedOrder.accountID, e.Symbol)
                    If Positions.Any Then
                        Dim AccountPosition As AccountPosition = Positions.FirstOrDefault
                        If AccountPosition IsNot Nothing Then
                            EntryExecutedPrice = AccountPosition.PricePaid
                            ExecutedOrderWasSoldSHort = AccountPosition.longOrShort = AccountPosition.EnumLongShort.Short
                        End If
                    End If
                    e.Session("EntryExecutedPrice") = EntryExecutedPrice
                    e.Session("ExecutedOrderWasSoldSHort") = ExecutedOrderWasSoldSHort
                End If
        End Select

        ' Portfolio skips the readiness and entry checks, because its entry price is always zero
        ' here.
        If (Quote.IsDataReady AndAlso EntryExecutedPrice > 0) OrElse e.Asset_Target = ProfitWrenchInput.EnumAssetTarget.Portfolio Then
            Dim LastStop As Decimal = e.Session("LastStop", 0)
            Dim LastStopSet As Boolean = e.Session("LastStopSet", False)
            ' A stage of -1 means no stage has been recorded yet.
            Dim LastStage As Integer = e.Session("LastStage", -1)
            Dim atr As Decimal = e.Session("atr", 0)
            Dim LastStageItem As ProfitWrenchStageItem = Nothing

            ' The stage that set the previous stop is tested for a stop-out before any new stage
            ' is chosen; on a hit the method returns at once with PriceConditionMet and no
            ' TriggerPrice.
            If LastStopSet AndAlso LastStage > -1 Then
                LastStageItem = e.GetStage(LastStage)
                If LastStageItem IsNot Nothing Then
                    If LastStageItem.RequiresATR AndAlso atr = 0 Then
                        atr = ReCalcAtr(e, LastStageItem)
                    End If
                    Output.PriceConditionMet = LastStageItem.IsStoppedOut(e, Quote, EntryExecutedPrice, ExecutedOrderWasSoldSHort, LastStop, LastStopSet, atr)
                    If Output.PriceConditionMet Then
                        ' Auto reset clears the stop and stage so the next call starts fresh from
                        ' stage selection; without it the old stop stays in session.
                        If e.Use_Auto_Reset Then
                            LastStopSet = False
                            LastStage = -1
                            LastStop = 0
                            e.Session("LastStop") = LastStop
                            e.Session("LastStage") = LastStage
                            e.Session("LastStopSet") = LastStopSet
                        End If
                        Return Output
                    End If
                End If
            End If

            ' Stages only move upward: if stage 2 set the last stop and stage 1 is now active,
            ' stage 2 is kept, but an active stage 3 replaces it.
            Dim Stage As ProfitWrenchStageItem = e.GetActiveStageOrFirstEnabedlStage(Quote, EntryExecutedPrice)
            If LastStageItem Is Nothing Then
                LastStageItem = Stage
            ElseIf Stage IsNot Nothing AndAlso Stage.Stage > LastStageItem.Stage Then
                LastStageItem = Stage
            End If

            If LastStageItem IsNot Nothing AndAlso LastStageItem.Enabled = True Then
                ' Once a stop exists, the stage recomputes it on every call; before that, a stop
                ' is computed only when the stage contains the current price.
                If LastStopSet OrElse LastStageItem.ContainsPrice(Quote, EntryExecutedPrice) Then
                    If LastStageItem.RequiresATR AndAlso atr = 0 Then
                        atr = ReCalcAtr(e, LastStageItem)
                    End If
                    Dim ResponseStop = LastStageItem.GetMinimumStop(e, Quote, EntryExecutedPrice, ExecutedOrderWasSoldSHort, LastStop, LastStopSet, atr)
                    LastStop = ResponseStop.Data
                    ' LastStop takes the response data even on error, but LastStopSet is true only
                    ' for an error-free response.
                    LastStopSet = Not ResponseStop.Errors.Any
                End If
                e.Session("LastStop") = LastStop
                e.Session("LastStage") = CInt(LastStageItem.Stage)
            End If

            If LastStopSet Then
                Output.TriggerPrice = LastStop
            Else
                Output.Errors.Add("Stop price not set yet")
            End If
            e.Session("atr") = atr
            e.Session("LastStopSet") = LastStopSet

            Stage = Nothing
            LastStageItem = Nothing
        Else
            Output.Errors.Add("Data not ready!")
        End If
        Return Output
    End Function

    ''' <summary>
    ''' Needs at least Selection_Shift plus Selection_Window_Size bars, for example a shift of 2 and
    ''' a window of 14 need 16 bars. It averages ATR values from the selection ending at the last
    ''' bar and clamps the result to ATR_Minimum and ATR_Maximum.
    ''' </summary>
    Private Shared Function ReCalcAtr(Input As ProfitWrenchInput, StageItem As ProfitWrenchStageItem) As Decimal
        Dim OHLC As HistoricalDataPointChain = Input.garleDor.Data.OHLC(Input.Symbol, StageItem.Interval, StageItem.Time_Span)
        If OHLC.IsDataReady AndAlso OHLC.Data.Count >= StageItem.Selection_Shift + StageItem.Selection_Window_Size Then
            Return Constrain(CalcAverage(GetATRValues(StageItem.ATR_Source_Type, DataHelper.GetSelectionData(StageItem, OHLC, OHLC.Data.Count - 1), False), StageItem.ATR_Average_Type), Input.ATR_Minimum, Input.ATR_Maximum, False)
        End If
        ' Returning Nothing gives zero for a Decimal, so the caller's atr = 0 check makes it retry
        ' on the next call.
        Return Nothing
    End Function

End Class
