' Defines a quote signal that compares the current quote price with a reference price taken from
' the account's orders or positions. TradingAboveBelowExecutedOrderInput chooses the reference
' source, which quote price triggers, whether the level counts above or below, and an offset.
' GetData checks the input, finds the associated root order and requires ready quote data. It then
' resolves the reference price from the chosen source and stores it in e.Session, so later calls
' with that session entry set skip the lookup. CheckLevelReach shifts the reference price by the
' offset and tests the trigger price against it; a hit emits e.Signals.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Enums
Imports garleDor.Collections
Imports garleDor.Attributes
Imports garleDor.Addin

<Serializable>
Public NotInheritable Class TradingAboveBelowExecutedOrderInput
    Inherits QuoteSignalInput

    ''' <summary>
    ''' The first two sources read the root order's history for the last completely filled entering
    ''' or exiting record. The middle two take PricePaid of the first or last account position whose
    ''' symbol matches the quote. The last two take limitPrice of the last not fully filled limit
    ''' order for that symbol, on the entering or exiting side.
    ''' </summary>
    Enum EnumExecutedOrderSource

        Last_Entry_Executed_Per_Associated_Order

        Last_Exiting_Executed_Per_Associated_Order

        First_Current_Open_Position_With_Same_Symbol_Avg_Price

        Last_Current_Open_Position_With_Same_Symbol_Avg_Price

        Last_Entering_Open_Limit_Order_With_Same_Symbol

        Last_Exiting_Open_Limit_Order_With_Same_Symbol

    End Enum

    Public Sub New()
        MyBase.New()

        ' Bullish is the signal emitted by default when the level is reached.
        Signals = SignalOutputItem.EnumSignalType.Bullish

    End Sub

    <Display(Description:="Specifies the type of signal to emit")>
    Public Property Signals As SignalOutputItem.EnumSignalType

    ''' <summary>
    ''' Chooses which quote price DataHelper.GetPrice reads for the comparison against the offset
    ''' level.
    ''' </summary>
    <FormSeparatorAttribute("Condition")>
    <Display(Description:="Specifies what type of price will trigger signal.")>
    Public Property Trigger_Price As CommonShared.EnumQuotePriceType

    ''' <summary>
    ''' When will levels below or above trigger emitting signa.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>For above = amount + percent offset.
    ''' For below= amount - percent offset.</remarks>
    <Display(Description:="Specifies the level above or below the executed price 'when' the condition is true .")>
    Public Property [When] As DataHelper.EnumLevelAboveBelowType

    <Display(Description:="Specifies the level above or below the executed price 'when' the condition is true .")>
    Public Property Executed_Order_Source As EnumExecutedOrderSource = EnumExecutedOrderSource.Last_Entry_Executed_Per_Associated_Order

    ''' <summary>
    ''' Unit and amount are passed together to MarketMath.GetOffsetPrice to shift the reference
    ''' price.
    ''' </summary>
    <FormSeparatorAttribute("Offset")>
    <Display(Description:="Specifies offset unit.")>
    Public Property Offset_Unit As EnumAmountUnit = EnumAmountUnit.Units

    <Display(Description:="Specifies the amount to offset from the executed price.")>
    Public Property Offset As Decimal = 0

    ''' <summary>
    ''' Hidden from the input form; GetData uses it to look up the quote, whose own symbol then
    ''' filters positions and orders.
    ''' </summary>
    <HideFormMember>
    Public Overrides Property Symbol As String

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return Me.GetAutoInputTitle
        End Get
    End Property

End Class

''' <summary>
''' Quote signal class whose GetData resolves a reference price and tests the configured trigger
''' price against it.
''' </summary>
<Serializable>
Public NotInheritable Class TradingTradingAboveBelowExecutedOrder
    Inherits QuoteSignalBase

    Private _AddinClassInfo As AddinClassInfo

    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get
            If _AddinClassInfo Is Nothing Then
                _AddinClassInfo = New AddinClassInfo
                With _AddinClassInfo
                    .Title = "[i] Trading Above Below Order Executed Price"
                    .Description = "Signals buy or sell when comparing current price to order executed price."
                    .UniqueGUID = "40C8C525-EBB3-459E-B09C-E3811095A7C4"
                    .AddinType = AddinClassInfo.EnumAddinType.QuoteSignal
                    .Version = 1
                End With
            End If
            Return _AddinClassInfo
        End Get
    End Property

    ''' <summary>
    ''' Each failure path returns early with an error, and no reference price is stored in the
    ''' session, so the next call retries the lookup.
    ''' </summary>
    Public Function GetData(ByVal e As TradingAboveBelowExecutedOrderInput) As QuoteSignalOutput

        Dim OutputData As QuoteSignalOutput = New QuoteSignalOutput

        If e.IsValid = False Then
            OutputData.Errors.Clear()
            OutputData.Errors.Add(CType(e.Errors, List(Of ErrorsItems)))
            If OutputData.Errors.HasErrors = False Then
                OutputData.Errors.Add("Check input")
            End If
            Return OutputData
        End If

        ' Every source needs the root order: the history sources read its OrderHistory, and the
        ' others use its accountID.
        Dim RootOrder As Abstracts.Order = e.garleDor.Order.GetAssociatedRootOrder(e.AssociatedOrderInfo)

        'Return error if no root order exist.
        If RootOrder Is Nothing Then
            OutputData.Errors.Add("No root order exist.")
            Return OutputData
        End If

        Dim QuoteData As Abstracts.Quote = e.garleDor.Data.Quote(e.Symbol)

        With QuoteData

            If .IsDataReady = False Then
                OutputData.Errors.Add("Quote data not ready.")
                Return OutputData
            End If

            ' A value of 0 here means no reference price is known yet. Any non-zero stored value
            ' is reused as is, even if Executed_Order_Source changes later.
            Dim ExecutedPrice As Decimal = CDec(e.Session("executedPrice", 0))

            If ExecutedPrice = 0 Then

                Select Case e.Executed_Order_Source

                    Case TradingAboveBelowExecutedOrderInput.EnumExecutedOrderSource.Last_Entry_Executed_Per_Associated_Order
                        ' LastOrDefault keeps the last matching record in OrderHistory enumeration
                        ' order; records not completely filled are ignored.
                        Dim LastEntryExecutedOrder As Abstracts.OrderHistoryReference = _
                            Enumerable.LastOrDefault(Of Abstracts.OrderHistoryReference) _
                                                                        (RootOrder.OrderHistory, _
                                                                         Function(m As Abstracts.OrderHistoryReference)
                                                                             Return m.IsEnteringTrade() _
                                                                                     AndAlso m.IsCompletelyFilled
                                                                         End Function)

                        If LastEntryExecutedOrder Is Nothing Then
                            OutputData.Errors.Add("Entry order doesn't not exist or not fully executed.")
                            Return OutputData
                        End If

                        ExecutedPrice = LastEntryExecutedOrder.executedPrice

                    Case TradingAboveBelowExecutedOrderInput.EnumExecutedOrderSource.Last_Exiting_Executed_Per_Associated_Order
                        Dim LastExitExecutedOrder As Abstracts.OrderHistoryReference = _
                            Enumerable.LastOrDefault(Of Abstracts.OrderHistoryReference) _
                                                (RootOrder.OrderHistory,
                                                 Function(m As Abstracts.OrderHistoryReference)
                                                     ' Same search as the entry case but on exiting
                                                     ' records, so a partly filled exit is skipped in
                                                     ' favour of an earlier complete one.
                                                     Return m.IsExitingTrade _
                                                             AndAlso m.IsCompletelyFilled
                                                 End Function)

                        If LastExitExecutedOrder Is Nothing Then
                            OutputData.Errors.Add("Entry order doesn't not exist or not fully executed.")
                            Return OutputData
                        End If
                        ExecutedPrice = LastExitExecutedOrder.executedPrice

                    Case TradingAboveBelowExecutedOrderInput.EnumExecutedOrderSource.First_Current_Open_Position_With_Same_Symbol_Avg_Price
                        ' Inside the With block, .symbol is the quote's symbol, so only positions
                        ' for that symbol in the root order's account qualify; FirstOrDefault
                        ' takes the first in returned order.
                        Dim FirstCurrentPositionPrice As Abstracts.AccountPosition = Enumerable.FirstOrDefault(Of Abstracts.AccountPosition)(e.garleDor.Order.GetAccountPositionsPerAccountID(RootOrder.accountID), Function(position As Abstracts.AccountPosition)
                                                                                                                                                                                                          Return CommonShared.StringEquals(position.symbol, .symbol)
                                                                                                                                                                                                      End Function)

                        If FirstCurrentPositionPrice Is Nothing Then
                            OutputData.Errors.Add(String.Format("Account position doesn't not exist for symbol '{0}'.", .symbol))
                            Return OutputData
                        End If

                        ExecutedPrice = FirstCurrentPositionPrice.PricePaid

                    Case TradingAboveBelowExecutedOrderInput.EnumExecutedOrderSource.Last_Current_Open_Position_With_Same_Symbol_Avg_Price
                        ' Same filter as the first-position source but keeps the last match, which
                        ' differs only when the account holds several positions for the symbol.
                        Dim LastCurrentPositionPrice As Abstracts.AccountPosition = Enumerable.LastOrDefault(Of Abstracts.AccountPosition)(e.garleDor.Order.GetAccountPositionsPerAccountID(RootOrder.accountID), Function(position As Abstracts.AccountPosition)
                                                                                                                                                                                                         Return CommonShared.StringEquals(position.symbol, .symbol)
                                                                                                                                                                                                     End Function)

                        If LastCurrentPositionPrice Is Nothing Then
                            OutputData.Errors.Add(String.Format("Account position doesn't not exist for symbol '{0}'.", .symbol))
                            Return OutputData
                        End If

                        ExecutedPrice = LastCurrentPositionPrice.PricePaid

                    Case TradingAboveBelowExecutedOrderInput.EnumExecutedOrderSource.Last_Entering_Open_Limit_Order_With_Same_Symbol
                        ' An open entering limit order qualifies only if it is not fully filled,
                        ' is for the same symbol and has a positive limitPrice; the last such
                        ' order in the list wins.
                        Dim LastEnteringOrder As Abstracts.OrderList = Enumerable.LastOrDefault(Of Abstracts.OrderList)(e.garleDor.Order.GetOrderList(RootOrder.accountID), Function(listedOrder As Abstracts.OrderList)
                                                                                                                                                                                  Return listedOrder.IsCompletelyFilled = False _
                                                                                                                                                                                          AndAlso CommonShared.StringEquals(listedOrder.symbol, .symbol) _
                                                                                                                                                                                          AndAlso listedOrder.limitPrice > 0 _
                                                                                                                                                                                          AndAlso listedOrder.IsEnteringTrade
                                                                                                                                                                              End Function)

                        If LastEnteringOrder Is Nothing Then
                            OutputData.Errors.Add(String.Format("No Open limit order exist for symbol '{0}'.", .symbol))
                            Return OutputData
                        End If

                        ExecutedPrice = LastEnteringOrder.limitPrice

                    Case TradingAboveBelowExecutedOrderInput.EnumExecutedOrderSource.Last_Exiting_Open_Limit_Order_With_Same_Symbol
                        ' Mirror of the entering case for exiting orders; its limitPrice becomes
                        ' the reference level.
                        Dim LastExitingOrder As Abstracts.OrderList = Enumerable.LastOrDefault(Of Abstracts.OrderList)(e.garleDor.Order.GetOrderList(RootOrder.accountID), Function(listedOrder As Abstracts.OrderList)
                                                                                                                                                                                 Return listedOrder.IsCompletelyFilled = False _
                                                                                                                                                                                         AndAlso CommonShared.StringEquals(listedOrder.symbol, .symbol) _
                                                                                                                                                                                         AndAlso listedOrder.limitPrice > 0 _
                                                                                                                                                                                         AndAlso listedOrder.IsExitingTrade
                                                                                                                                                                             End Function)

                        If LastExitingOrder Is Nothing Then
                            OutputData.Errors.Add(String.Format("No Open limit order exist for symbol '{0}'.", .symbol))
                            Return OutputData
                        End If

                        ExecutedPrice = LastExitingOrder.limitPrice

                End Select

                ' Caches the resolved price in the session so later calls skip the source search;
                ' a resolved price of 0 leaves the next call looking it up again.
                e.Session("executedPrice", Nothing) = ExecutedPrice

            End If

            ' The positive-price check comes first, and AndAlso short-circuits, so CheckLevelReach
            ' never sees a zero or negative reference.
            If (ExecutedPrice > 0 AndAlso CheckLevelReach(QuoteData, ExecutedPrice, e)) Then
                OutputData.Data.SignalType = e.Signals
            Else
                ' This message is added whenever the signal is not emitted, including when a
                ' positive price exists but the level is not reached.
                OutputData.Errors.Add("No executed price found.")
            End If

        End With

        Return OutputData

    End Function

    ''' <summary>
    ''' Adds the offset returned by MarketMath.GetOffsetPrice to the reference price.
    ''' DataHelper.IsABoveOrBelow then tests the chosen trigger price against that level in the
    ''' direction set by e.When.
    ''' </summary>
    Private Function CheckLevelReach(ByVal Quote As Abstracts.Quote,
                                     ByVal LevelPrice As Decimal,
                                     ByVal e As TradingAboveBelowExecutedOrderInput) As Boolean
        ' For example, a reference of 100 for which GetOffsetPrice returns 2 gives a level of 102,
        ' and the trigger price is tested against 102.
        LevelPrice += Abstracts.MarketMath.GetOffsetPrice(LevelPrice, e.Offset, e.Offset_Unit, Quote)
        Return DataHelper.IsABoveOrBelow(e.When, LevelPrice, DataHelper.GetPrice(Quote, e.Trigger_Price))
    End Function

End Class
