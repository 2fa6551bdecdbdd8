Imports garleDor.Abstracts
Imports Xunit

Namespace Model

    Public Class MarketRulesTests

        <Fact>
        Public Sub OffsetsAndShareConversionsFollowTheirUnits()
            ' A MinTick of 0.05 is the tick size used when the offset unit is Tick.
            Dim q As New Quote("X") With {.lastTrade = 40D, .bid = 39.9D, .ask = 40.1D, .MinTick = 0.05D}
            ' Percent gives 5% of 40 = 2. Tick gives 3 × 0.05 = 0.15. Basis points give 10 ×
            ' 0.0001 × 40 = 0.04.
            Assert.Equal(2D, MarketMath.GetOffsetPrice(40D, 5D, garleDor.Enums.EnumAmountUnit.Percent, q))
            Assert.Equal(0.15D, MarketMath.GetOffsetPrice(40D, 3D, garleDor.Enums.EnumAmountUnit.Tick, q))
            Assert.Equal(0.04D, MarketMath.GetOffsetPrice(40D, 10D, garleDor.Enums.EnumAmountUnit.Basis_Points, q))
            ' 1000 dollars at 40 = 25 shares; 1010 rounds down to 25.
            Assert.Equal(25D, MarketMath.ConvertShares(q, 1010D, MarketMath.EnumShareConversionType.ValueToQuantity, MarketMath.EnumShareConversionTypeRoundingDirection.RoundDown, 0))
            ' Lot turns a count of lots into shares, 3 → 300.
            Assert.Equal(300D, MarketMath.ConvertShares(q, 3D, MarketMath.EnumShareConversionType.Lot, MarketMath.EnumShareConversionTypeRoundingDirection.Round, 0))
            ' The move from 40 to 35 is −5/40 = −12.5 percent.
            Assert.Equal(-12.5D, MarketMath.PercentageChange(40D, 35D))
        End Sub

        <Fact>
        Public Sub TheTradingCalendarSkipsWeekends()
            ' December 2026 begins on a Tuesday, so its Fridays fall on the 4th, 11th and 18th,
            ' and the third one is the 18th.
            Assert.Equal(New Date(2026, 12, 18), MarketMath.GetXWeekDayInMonth(New Date(2026, 12, 1), DayOfWeek.Friday, 3))
            ' Monday 14 Dec 2026 -> Friday 11 Dec; two trading days back -> Thursday 10 Dec.
            Assert.Equal(New Date(2026, 12, 11), MarketMath.GetPreviousTradingDay(New Date(2026, 12, 14), True))
            Assert.Equal(New Date(2026, 12, 10), MarketMath.GetPreviousTradingDay(New Date(2026, 12, 14), 2, True))
            ' With the flag False, weekends are not skipped, so the day before Monday the 14th is
            ' Sunday the 13th.
            Assert.Equal(New Date(2026, 12, 13), MarketMath.GetPreviousTradingDay(New Date(2026, 12, 14), False))
            ' Snapping to 15-minute steps floors 9:59:30 to 9:45.
            Assert.Equal(New Date(2026, 12, 14, 9, 45, 0), MarketMath.GetIntervalSnapPointByMinute(New Date(2026, 12, 14, 9, 59, 30), 15))
        End Sub

        <Fact>
        Public Sub OperatorsCompareRangesAndGroupsStopEarly()
            ' Between accepts its bounds in either order: with 7 and 3 it holds for 5 but not for
            ' 8, and Outside holds for 8.
            Assert.True(CommonShared.CompareValues(5D, CommonShared.EnumOperatorTypes.Between, 7D, 3D))
            Assert.False(CommonShared.CompareValues(8D, CommonShared.EnumOperatorTypes.Between, 7D, 3D))
            Assert.True(CommonShared.CompareValues(8D, CommonShared.EnumOperatorTypes.Outside, 7D, 3D))
            ' Between needs the second bound, while Over compares with one value, so 5 over 4
            ' holds.
            Assert.True(CommonShared.RequiresSecondValue(CommonShared.EnumOperatorTypes.Between))
            Assert.True(CommonShared.CompareValues(5D, CommonShared.EnumOperatorTypes.Over, 4D))

            ' An Or result that is already True settles its group, so further Or items are not
            ' processed, while And items still are.
            Dim results As New List(Of KeyValuePair(Of CommonShared.EnumBooleanOperatorTypes, Boolean)) From {
                New KeyValuePair(Of CommonShared.EnumBooleanOperatorTypes, Boolean)(CommonShared.EnumBooleanOperatorTypes.Or, True)}
            Assert.False(MarketCondition.CanProcessType(CommonShared.EnumBooleanOperatorTypes.Or, results))
            Assert.True(MarketCondition.CanProcessType(CommonShared.EnumBooleanOperatorTypes.And, results))
        End Sub

        <Fact>
        Public Sub OrderSidesKnowTheirEntryExitAndReverse()
            ' The exit of a short sale is a buy to cover, and reversing a buy-to-close gives a
            ' sell-to-open.
            Assert.Equal(OrderBase.enumOrderAction.Buy_to_Cover, OrderBase.GetExitActionType(OrderBase.enumOrderAction.SellShort))
            Assert.Equal(OrderBase.enumOrderAction.Sell_Open, OrderBase.GetReverseActionType(OrderBase.enumOrderAction.Buy_Close))
            ' CSEL counts as an exiting action that is not a short sale.
            Dim o As New Order With {.orderAction = OrderBase.enumOrderAction.CSEL}
            Assert.True(o.IsExitingTrade)
            Assert.False(o.IsSoldShort)
            ' An open order whose filled quantity equals its ordered quantity is completely filled
            ' and can no longer be cancelled.
            o.orderStatus = OrderBase.EnumOrderStatus.Open
            o.orderedQuantity = 10 : o.filledQuantity = 10
            Assert.True(o.IsCompletelyFilled)
            Assert.False(o.CanCancel)
            ' For an option a short sale becomes Sell_Open, while for a stock a Buy_Close becomes
            ' Buy_to_Cover.
            Assert.Equal(OrderBase.enumOrderAction.Sell_Open, Order.ConvertOrderAction(OrderBase.enumOrderAction.SellShort, Quote.EnumType.Option))
            Assert.Equal(OrderBase.enumOrderAction.Buy_to_Cover, Order.ConvertOrderAction(OrderBase.enumOrderAction.Buy_Close, Quote.EnumType.Stock))
            ' An ID built for practice account 2 is recognised as a practice account.
            Assert.True(OrderBase.IsPracticeAccount(AccountBase.GetPracticeAccountIDShared(2)))
        End Sub

        <Fact>
        Public Sub AStopTriggerBecomesAPriceConditionOnTheFollowedPrice()
            ' A bid of 9.9 and a last trade of 10 leave both stop levels untouched.
            Dim q As New Quote("X") With {.lastTrade = 10D, .bid = 9.9D, .ask = 10.1D}
            Dim o As New Order With {.Quote = q, .orderAction = OrderBase.enumOrderAction.Buy}
            Assert.Equal(OrderBase.EnumTriggerType.ConditionalPriceStopIfTouchedLTBid, Order.ConvertEnumTriggerType(OrderBase.EnumPriceType.StopTouchedIfLTBid))
            ' Each call adds one price condition in call order, so index 0 holds the 9.5 level and
            ' index 1 holds the 10.5 level.
            Order.AttachTriggerConditionsBase(o, OrderBase.EnumTriggerType.ConditionalPriceStopIfTouchedLTBid, q, 9.5D, False)
            Order.AttachTriggerConditionsBase(o, OrderBase.EnumTriggerType.StopMarket, q, 10.5D, True)
            Assert.True(o.HasRealConditions(MarketCondition.EnumGroupType.B_PriceConditions))
            Dim belowBid = o.PriceConditions(0)
            Dim shortStop = o.PriceConditions(1)
            Assert.False(belowBid.GetConditionStatus(q).Valid)
            Assert.False(shortStop.GetConditionStatus(q).Valid)
            ' Moving the bid down to 9.5 and the last trade up to 10.5 reaches both levels, so
            ' both conditions become valid.
            q.bid = 9.5D : q.lastTrade = 10.5D
            Assert.True(belowBid.GetConditionStatus(q).Valid)
            Assert.True(shortStop.GetConditionStatus(q).Valid)
        End Sub

        <Fact>
        Public Sub AnOrderIsResetForANewPlacementAndWaitsForItsPermission()
            Dim o As New Order With {.orderId = "7", .filledQuantity = 5, .orderStatus = OrderBase.EnumOrderStatus.FILLED}
            o.Add(New Order With {.orderId = "8"})
            o.Conditions.Add(New MarketCondition With {.Code = "x"})
            o.PriceConditions.Add(New MarketCondition With {.Code = "y", .IsEnabled = False})
            ' The enabled condition counts as real, but the only price condition is disabled, so
            ' the price group has none.
            Assert.True(o.HasRealLegConditions)
            Assert.False(o.HasRealConditions(MarketCondition.EnumGroupType.B_PriceConditions))
            ' An AlertBox request leaves the order without permission. Reset clears the child's ID
            ' and the filled quantity but grants nothing; only setting the state to Granted does.
            o.RequestPermission(New Security.PermissionRequest(Security.PermissionRequest.EnumRequestType.AlertBox))
            Assert.False(o.HasPermission)
            o.Reset()
            Assert.Null(o.Orders(0).orderId)
            Assert.Equal(0D, o.filledQuantity)
            Assert.False(o.HasPermission)
            o.PermissionState = Security.PermissionRequest.EnumPermissionState.Granted
            Assert.True(o.HasPermission)
        End Sub

        <Fact>
        Public Sub OptionSymbolsRoundTripThroughOccSymbology()
            Dim q As New Quote
            ' In OCC form the root is AAPL, the expiry is 15-01-17 and P means put. The strike
            ' 00102500 is in thousandths, so it is 102.5, and writing the symbol back gives the
            ' same text.
            Assert.True(q.ConvertFromOptionSymbology("AAPL150117P00102500"))
            Assert.Equal("AAPL", q.optionUnderlier)
            Assert.Equal(102.5D, q.strikePrice)
            Assert.Equal(OptionChainBase.EnumchainType.Put, q.OptionType)
            Assert.Equal("AAPL150117P00102500", q.ToOptionSymbology)
            ' A bare stock symbol is not option symbology.
            Assert.False(Quote.IsOptionSymbology("AAPL"))
        End Sub

    End Class

End Namespace
