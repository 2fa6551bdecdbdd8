Imports garleDor
Imports garleDor.Addin
Imports garleDor.Data
Imports Xunit

' 007's shared add-in rules (DataHelper), its swing point and simplification engines, the Kalman
' filter, a TA-Lib loader's catalog, the occurrences data miner and the screener's query, through the
' add-in pack's own code; and order add-ins and a provider input against the program (NewMaster).
Public Class AddinRulesTests

    ''' <summary>
    ''' Settable window size, shift and all-candles flag, implementing both selection interfaces so
    ''' one object drives DataHelper's window reads with and without the all-candles requirement.
    ''' </summary>
    Private Class Window : Implements Interfaces.IHistoricalDataWindowSelection, Interfaces.IHistoricalDataWindowSelectionWithAllRequiredOption
        Public Property Selection_Window_Size As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Window_Size
        Public Property Selection_Shift As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Shift
        Public Property Selection_Window_All_Candles_Required As Boolean Implements Interfaces.IHistoricalDataWindowSelectionWithAllRequiredOption.Selection_Window_All_Candles_Required
    End Class

    ' The TA-Lib buffers an indicator input carries.
    Private Class Buffers : Implements Interfaces.ISupportInternalTechnicalInputsAndOuput
        Public Property In_VolumeValues As Double() Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.In_VolumeValues
        Public Property In_HighValues As Double() Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.In_HighValues
        Public Property In_LowValues As Double() Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.In_LowValues
        Public Property In_OpenValues As Double() Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.In_OpenValues
        Public Property In_CloseValues As Double() Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.In_CloseValues
        Public Property In_StartIndex As Integer Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.In_StartIndex
        Public Property In_EndIndex As Integer Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.In_EndIndex
        Public Property Out_BeginIndex As Integer Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.Out_BeginIndex
        Public Property Out_ValuesLength As Integer Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.Out_ValuesLength
        Public Property Out_ReturnValues As Double() Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.Out_ReturnValues
        Public Property Out_ReturnValuesInteger As Integer() Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.Out_ReturnValuesInteger
        Public Property OutputData As Object() Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.OutputData
    End Class

    ' One candle a minute; high and low one above and below the close.
    Private Shared Function Candles(ParamArray closes As Double()) As List(Of HistoricalDataPoint)
        ' Candle i is stamped at minute i of one fixed day, so times are distinct and ordered; a
        ' 61st close would give minute 60, and Date's constructor throws.
        Return closes.Select(Function(c, i) New HistoricalDataPoint(New Date(2026, 1, 5, 10, i, 0), c, c + 1, c - 1, c, 100)).ToList
    End Function

    ''' <summary>
    ''' The i-th value carries the same minute stamp as the i-th candle from Candles, so a line and
    ''' candles built from the same index line up in time.
    ''' </summary>
    Private Shared Function Line(ParamArray values As Double()) As TechnicalDataChain
        Dim t As New TechnicalDataChain("x")
        t.Data.AddRange(values.Select(Function(v, i) New TechnicalOutputItem(v, New Date(2026, 1, 5, 10, i, 0))))
        Return t
    End Function

    <Fact>
    Public Sub AWindowEndsShiftCandlesBackAndMayRequireAllItsCandles()
        Dim h As New HistoricalDataPointChain
        h.Data.AddRange(Candles(1, 2, 3, 4, 5, 6))
        Dim w As New Window With {.Selection_Window_Size = 3, .Selection_Shift = 1}
        ' The window ends one candle before the index it is given: from index 4 (close 5) it takes
        ' indices 1 to 3, closes 2, 3 and 4.
        Assert.Equal({2.0, 3.0, 4.0}, DataHelper.GetSelectionData(w, h, 4).Select(Function(c) c.Close))
        ' From index 2 a window of three would start before the first candle, so only the two that
        ' exist, closes 1 and 2, come back.
        Assert.Equal({1.0, 2.0}, DataHelper.GetSelectionData(w, h, 2).Select(Function(c) c.Close))
        ' With the fourth argument False the size of 3 no longer limits the read, and every candle
        ' before index 5 comes back.
        Assert.Equal({1.0, 2.0, 3.0, 4.0, 5.0}, DataHelper.GetSelectionData(w, h, 5, False).Select(Function(c) c.Close))
        w.Selection_Window_All_Candles_Required = True
        ' Once all candles are required, the two-candle read at index 2 comes back empty instead
        ' of partial.
        Assert.Empty(DataHelper.GetSelectionData(w, h, 2))
        Assert.Equal(4, DataHelper.GetSelectionTotalIntervalSpan(w))
    End Sub

    <Fact>
    Public Sub AveragesConstraintsAndTrueRanges()
        ' The median of 1, 2, 3, 4 is the mean of the middle pair, (2 + 3) / 2 = 2.5; the Long
        ' overload averages 2 and 4 to 3.
        Assert.Equal(2.5, DataHelper.CalcAverage({4.0, 1.0, 3.0, 2.0}, Enums.EnumMathAverageType.Median))
        Assert.Equal(3.0, DataHelper.CalcAverage(New List(Of Long) From {2, 4}, Enums.EnumMathAverageType.Sma))
        ' An EMA of 1, 2, 3 giving 2.25 fits a weight of 2 / (3 + 1) = 0.5 seeded with the first
        ' value: 1, then 0.5 × 2 + 0.5 × 1 = 1.5, then 0.5 × 3 + 0.5 × 1.5 = 2.25.
        Assert.Equal(2.25, DataHelper.CalcAverage({1.0, 2.0, 3.0}, Enums.EnumMathAverageType.EMA))
        ' Zero bounds are no bounds unless they are asked for.
        Assert.Equal(7D, DataHelper.Constrain(7D, 0D, 0D, False))
        Assert.Equal(0D, DataHelper.Constrain(7D, 0D, 0D))
        ' With the flag off only the zero minimum is ignored; the nonzero maximum of 5 still caps
        ' 7.
        Assert.Equal(5D, DataHelper.Constrain(7D, 0D, 5D, False))
        ' Each candle against the one before; the last (current) one only when included.
        Dim c = Candles(10, 13, 12)
        ' With high and low one either side of the close, the first candle has no prior close and
        ' gives its range of 2, the second's high of 14 against the prior close of 10 gives 4, and
        ' the third is left out.
        Assert.Equal({2.0, 4.0}, DataHelper.GetATRValues(HistoricalDataPoint.EnumTrueRangeType.Standard, c, False))
        Assert.Equal(3, DataHelper.GetATRValues(HistoricalDataPoint.EnumTrueRangeType.Standard, c, True).Count)
    End Sub

    ' With a side of the book empty there is no bid/ask size ratio, and with both empty no share of
    ' the book, so neither size test gives a signal.
    <Fact>
    Public Sub AnEmptyBookSideGivesNoSizeSignal()
        Dim m = NewMaster()
        Dim q = m.Applications.Data.Quote("MSFT")
        ' A plain 300 / 0 would be infinite and pass Greater_Than 3, so the add-in must not treat
        ' the missing ratio as a large one.
        q.bidSize = 300 : q.askSize = 0 : q.IsDataReady = True
        Dim e As New BID_Ask_Metric_ComparisonssInput With {.Symbol = "MSFT", .Source = BID_Ask_Metric_ComparisonssInput.EnumCriteria.BID_Over_ASK_Size_Ratio,
            .Operator = Abstracts.CommonShared.EnumOperatorTypes.Greater_Than, .Value_1 = 3, .garleDor = New AddInConnection(m)}
        Assert.NotEqual(SignalOutputItem.EnumSignalType.Buy, New BID_Ask_Metric_ComparisonssAddin().GetData(e).Data.SignalType)
        q.bidSize = 0
        Assert.Equal(SignalOutputItem.EnumSignalType.x, SharedRatioAddin.GetData(New SharedRatioInput With {.Symbol = "MSFT", .garleDor = New AddInConnection(m)}).Data.SignalType)
    End Sub

    <Fact>
    Public Sub SignalsAreNormalisedFilteredAndInverted()
        Dim t = Date.Today
        Dim l As New List(Of SignalOutputItem) From {
            New SignalOutputItem(1D, t, SignalOutputItem.EnumSignalType.Buy), New SignalOutputItem(2D, t, SignalOutputItem.EnumSignalType.Buy),
            New SignalOutputItem(3D, t, SignalOutputItem.EnumSignalType.Sell), New SignalOutputItem(4D, t, SignalOutputItem.EnumSignalType.Buy)}
        ' Normalising drops a signal with the same type as the one before it: the Buy at 2 follows
        ' the Buy at 1 and goes, while the Sell at 3 and the Buy at 4 each change type and stay.
        DataHelper.NormalizeBuySellData(l)
        Assert.Equal({1D, 3D, 4D}, l.Select(Function(s) s.Value))
        ' Buy_Only then removes the Sell at 3; like the other two calls it changes the list in
        ' place.
        DataHelper.FilterBuySellData(l, SignalOutputItem.BuySellInclusionFilter.Buy_Only)
        Assert.Equal({1D, 4D}, l.Select(Function(s) s.Value))
        DataHelper.InvertSignals(l)
        Assert.All(l, Sub(s) Assert.Equal(SignalOutputItem.EnumSignalType.Sell, s.SignalType))
    End Sub

    <Fact>
    Public Sub CrossingLinesGiveBuysAndSellsAndTurnsGiveSwingSignals()
        ' Against a flat line at 2 the first line goes from 1 to 3 at minute 1, crossing up for a
        ' Buy, and from 5 to 1 at minute 3, crossing down for a Sell.
        Dim r = Line(1, 3, 5, 1).ToPairCrossingBuySellSignals(Line(2, 2, 2, 2, 2), 0D, HistQuoteDataBaseRequest.EnumBarInterval.OneMinute)
        Assert.Equal(New SignalOutputItem.EnumSignalType() {SignalOutputItem.EnumSignalType.Buy, SignalOutputItem.EnumSignalType.Sell}, r.Data.Select(Function(s) s.SignalType).ToArray)
        Assert.Equal({1, 3}, r.Data.Select(Function(s) s.Date.Minute))
        Dim o As New TechnicalOutput
        o.Data.Add(Line(1, 3, 2, 0, 4))
        ' 3 sits above both neighbours (1 and 2) and gives a Sell, 0 below both (2 and 4) gives a
        ' Buy; the two ends lack a neighbour and give nothing.
        Dim swings = DataHelper.GenerateSwingPointSignals(o)
        Assert.Equal(New SignalOutputItem.EnumSignalType() {SignalOutputItem.EnumSignalType.Sell, SignalOutputItem.EnumSignalType.Buy}, swings.Data.Select(Function(s) s.SignalType).ToArray)
        Assert.True(DataHelper.CrossesAbove(Candles(9)(0), Candles(11)(0), 10D))
        Assert.False(DataHelper.CrossesAbove(Candles(11)(0), Candles(12)(0), 10D))
    End Sub

    <Fact>
    Public Sub SwingPointsNeedTheirNeighboursOnBothSides()
        Dim c = Candles(5, 8, 6, 4, 7, 6, 9)
        Dim all = DataHelper.GetPivots(c, SwingPoint.EnumSwingPointSearchType.Simple_3_Point_Pattern, SwingPoint.EnumSwingPointSearchFilter.All)
        ' By close, 8 (between 5 and 6) and 7 (between 4 and 6) are highs, 4 (between 6 and 7) and
        ' 6 (between 7 and 9) are lows.
        Assert.Equal({8.0, 4.0, 7.0, 6.0}, all.Select(Function(p) p.DataPoint.Close))
        Assert.Equal({4.0, 6.0}, DataHelper.GetPivots(c, SwingPoint.EnumSwingPointSearchType.Simple_3_Point_Pattern, SwingPoint.EnumSwingPointSearchFilter.Low_Point).Select(Function(p) p.DataPoint.Close))
        ' Two on each side: the low at 4 passes, the high at 8 has one candle before it.
        Dim complex = DataHelper.GetPivots(c, SwingPoint.EnumSwingPointSearchType.Complex_Patterns, SwingPoint.EnumSwingPointSearchFilter.All)
        ' 7 fails the two-each-side test because 9, two candles after it, is higher, and 6 has
        ' only one candle after it.
        Assert.Equal({4.0}, complex.Select(Function(p) p.DataPoint.Close))
        Dim p1 = DataHelper.IsPivot(c, 2, SwingPoint.EnumSwingPointSearchType.Simple_3_Point_Pattern)
        Assert.True(p1.IsPivot)
        ' High is 9, which is the high of the candle closing 8 (8 + 1) and the highest of the
        ' first three candles.
        Assert.Equal(9D, p1.High)
    End Sub

    ' The program's order part as an add-in's connection reaches it (Applications.Order): the root
    ' order and the queue; cancels and placed orders are recorded, and a placement may be rejected.
    Public Class AddinHostOrders
        Public Property Root As Abstracts.Order
        Public Property Queue As New List(Of Abstracts.Order)
        Public Property Cancelled As New List(Of String)
        Public Property Placed As New List(Of Abstracts.Order)
        Public Property Rejects As Boolean
        Public Function GetAssociatedRootOrder(e As Abstracts.OrderProxy) As Abstracts.Order
            Return Root
        End Function
        ''' <summary>
        ''' The account test runs before the add-in's predicate, so f only ever sees orders of the
        ''' given account.
        ''' </summary>
        Public Function GetOrderQueueUsingFunction(AccountID As String, f As Func(Of Abstracts.Order, Boolean)) As List(Of Abstracts.Order)
            Return Queue.Where(Function(o) o.accountID = AccountID AndAlso f(o)).ToList
        End Function
        ''' <summary>
        ''' Records the GUID and returns an empty response; nothing leaves Queue, so a later queue
        ''' read still finds the cancelled order.
        ''' </summary>
        Public Function CancelOrderInOrderQueueByOrderID(AccountID As String, ItemGUID As String) As Response.BasicResponse
            Cancelled.Add(ItemGUID)
            Return New Response.BasicResponse
        End Function
        Public Function CancelOrderInOrderQueue(o As Object) As Response.BasicResponse
            Return New Response.BasicResponse
        End Function
        ''' <summary>
        ''' Each order is recorded before the response is built, so a rejected placement still
        ''' appears in Placed, with the response carrying the error text rejected.
        ''' </summary>
        Public Function PlaceOrder(o As Object) As Response.GenericResponse(Of Abstracts.Order)
            Placed.Add(CType(o, Abstracts.Order))
            Dim r As New Response.GenericResponse(Of Abstracts.Order)
            If Rejects Then r.Errors.Add("rejected")
            Return r
        End Function
    End Class
    Public Class AddinHostApplications
        Public ReadOnly Property Order As New AddinHostOrders
    End Class
    Public Class AddinHost
        Public ReadOnly Property Applications As New AddinHostApplications
    End Class

    ' Cancelling the associated buy or sell legs in the queue leaves another trade of the account alone.
    <Fact>
    Public Sub TheCancelManagerCancelsOnlyTheRootsOwnLegsInTheQueue()
        Dim host As New AddinHost
        Dim root As New Abstracts.Order("MSFT") With {.accountID = "A1", .orderAction = Abstracts.OrderBase.enumOrderAction.Buy}
        Dim leg As New Abstracts.Order("MSFT") With {.accountID = "A1", .orderId = "1", .orderAction = Abstracts.OrderBase.enumOrderAction.Sell}
        Dim other As New Abstracts.Order("GOOG") With {.accountID = "A1", .orderId = "2", .orderAction = Abstracts.OrderBase.enumOrderAction.Buy}
        ' Only this history reference ties the leg to the root; the other order shares the account
        ' and the root's Buy action, so neither alone picks out the leg.
        root.OrderHistory.Add(New Abstracts.OrderHistoryReference(leg))
        host.Applications.Order.Root = root
        host.Applications.Order.Queue.AddRange({leg, other})
        Dim e As New Cancel_Manager_SimpleInput With {.Mode = Cancel_Manager_SimpleInput.EnumActivityMode.Cancel_All_Associated_Buy_Or_Sell_Orders_In_Orders_Queue, .Cancel_Root_Order = False,
            .AssociatedOrderInfo = New Abstracts.OrderProxy(root), .garleDor = New AddInConnection(host)}
        Assert.False(New Cancel_Manager_Simple().GetData(e).Errors.HasErrors)
        ' The cancel goes by ItemGUID, not orderId, so the leg's GUID must be the only entry.
        Assert.Equal({leg.ItemGUID}, host.Applications.Order.Cancelled)
    End Sub

    <Fact>
    Public Sub SimplificationKeepsTheCornersOnTheOriginalScale()
        Dim pts = {New garleDorPoint(0, 0), New garleDorPoint(1, 1), New garleDorPoint(2, 2), New garleDorPoint(3, 10), New garleDorPoint(4, 0)}.ToList
        ' (1, 1) lies on the straight line from (0, 0) to (2, 2) and is dropped; the other four
        ' points are corners and stay.
        Dim r = Simplifynet.SimplifyUtility.Simplify(pts, 0.5)
        Assert.Equal({0.0, 2.0, 3.0, 4.0}, r.Select(Function(p) Math.Round(p.X, 6)))
        Assert.Equal({0.0, 2.0, 10.0, 0.0}, r.Select(Function(p) Math.Round(p.Y, 6)))
        ' A point's Angle is that of the segment leaving it: (3, 10) starts the fall to (4, 0), so
        ' its angle is negative.
        Assert.True(r(2).Angle < 0)
    End Sub

    ' On the normalised scale (x and y each 0 to 1) the segments rise 1 and fall 1 over 0.5.
    <Fact>
    Public Sub SegmentAnglesAreInDegrees()
        Dim r = Simplifynet.SimplifyUtility.Simplify({New garleDorPoint(0, 0), New garleDorPoint(2, 2), New garleDorPoint(4, 0)}.ToList, 0.5)
        ' atan2(1, 0.5) is about 63.4349 degrees; the raw 2-over-2 rise would give 45, so the
        ' angle is taken on the normalised scale.
        Dim a = Math.Round(Math.Atan2(1, 0.5) * 180 / Math.PI, 4)
        Assert.Equal({a, -a}, r.Take(2).Select(Function(p) Math.Round(p.Angle, 4)))
    End Sub

    <Fact>
    Public Sub TheKalmanFilterFollowsAMovingMeasurement()
        Dim k As New VerySimpleKalman.Kalman1D
        k.Reset(0.01, 0.01, 1, 1, 10)
        Dim v As Double
        For i = 0 To 200
            v = k.Update(10 + i, 1)
        Next
        ' The measurement has climbed by 1 per update from 10 to 210, and the estimate ends within
        ' 1 of that last value.
        Assert.InRange(v, 209.0, 211.0)
        ' A one-step prediction runs about 1 ahead of the estimate, the rate the measurement has
        ' been climbing.
        Assert.InRange(k.Predicition(1) - v, 0.9, 1.1)
    End Sub

    ' A Strong_Sell directive is stored as 0, and a later read still finds it.
    <Fact>
    Public Sub AFlowSwitchReadsBackAStoredStrongSell()
        Dim order As New Abstracts.Order("MSFT")
        Dim f As New Flow_Switch_Buy_Sell_Hold
        Dim w As New Flow_Switch_Buy_Sell_HoldInput With {.Mode = Flow_Switch_Buy_Sell_HoldInput.EnumMode.Writing, .Output_Value = Flow_Switch_Buy_Sell_HoldInput.EnumBSHTargetType.Strong_Sell, .AssociatedOrderInfo = New Abstracts.OrderProxy(order)}
        Assert.False(f.GetData(w).Errors.HasErrors)
        ' The read names its target in Value_1 rather than Output_Value; both calls go through the
        ' same add-in instance and wrap the same order.
        Dim r As New Flow_Switch_Buy_Sell_HoldInput With {.Mode = Flow_Switch_Buy_Sell_HoldInput.EnumMode.Reading, .Value_1 = Flow_Switch_Buy_Sell_HoldInput.EnumBSHTargetType.Strong_Sell, .AssociatedOrderInfo = New Abstracts.OrderProxy(order)}
        Assert.False(f.GetData(r).Errors.HasErrors)
    End Sub

    <Fact>
    Public Sub TheMovingAverageCatalogRunsThroughTaLib()
        Dim entries = GenericTechnicalLoader.GetDynamicAddinListShared(Nothing, "Wma")
        Assert.Equal({"Sma", "Ema", "Wma", "Dema", "Kama", "Tsf"}, entries.Select(Function(x) x.Tag))
        Dim prices = Enumerable.Range(1, 10).Select(Function(i) CDbl(i)).ToList
        For Each entry In entries
            Dim b As New Buffers
            ' Enum.Parse is case-sensitive here, so each catalog tag must spell a
            ' MovingAverageList member exactly or the test throws.
            Dim m = CType([Enum].Parse(GetType(DataHelper.MovingAverageList), entry.Tag), DataHelper.MovingAverageList)
            ' Every average runs over prices 1 to 10 with a period of 3 and must report success
            ' and some output.
            Assert.Equal(TicTacTec.TA.Library.Core.RetCode.Success, DataHelper.GetMovingAverageListData(b, 3, m, prices))
            Assert.True(b.Out_ValuesLength > 0, entry.Tag)
        Next
        Dim sma As New Buffers
        DataHelper.GetMovingAverageListData(sma, 3, DataHelper.MovingAverageList.Sma, prices)
        Assert.Equal(2, sma.Out_BeginIndex)
        ' The first full three-price window ends at index 2, where output starts: output 0 is (1 +
        ' 2 + 3) / 3 = 2, output 1 is (2 + 3 + 4) / 3 = 3, and output 7, the last of eight, is (8
        ' + 9 + 10) / 3 = 9.
        Assert.Equal({2.0, 3.0, 9.0}, {sma.Out_ReturnValues(0), sma.Out_ReturnValues(1), sma.Out_ReturnValues(7)})
    End Sub

    <Fact>
    Public Sub CsvBecomesATable()
        ' Rows end in a bare line feed, and with True the first line becomes the column names
        ' rather than a data row.
        Dim t = DataHelper.CSVToDataTable("Date,Value,Note" & vbLf & "2026-01-05,1.5,""a, b""" & vbLf & "2026-01-06,2,""say """"hi""""""", True)
        Assert.Equal({"Date", "Value", "Note"}, t.Columns.Cast(Of System.Data.DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(2, t.Rows.Count)
        ' A comma inside quotes stays part of the field, and doubled quotes inside a quoted field
        ' come back as one quote each.
        Assert.Equal("a, b", t.Rows(0)("Note"))
        Assert.Equal("say ""hi""", t.Rows(1)("Note"))
    End Sub

    ' An order without an account: its figure can't be read, which is an error, not a figure of 0.
    <Fact>
    Public Sub MoneyManagementReportsAFigureItCouldNotRead()
        Dim i As New MoneyManagementInput With {.Operator = Abstracts.CommonShared.EnumOperatorTypes.Less_Than, .Value_1 = 1000,
            .AssociatedOrderInfo = New Abstracts.OrderProxy(New Abstracts.Order("MSFT"))}
        i.garleDor = New AddInConnection(NewMaster())
        Dim r = New MoneyManagement().GetData(i)
        ' Read as 0, the figure would pass Less_Than 1000; instead the result is invalid and names
        ' the empty account ID.
        Assert.False(r.IsValid)
        Assert.Contains("Account ID is empty", r.Errors.Select(Function(x) x.Problem))
    End Sub

    ' Puts the input on a 100-share MSFT leg of a queued practice template, with a 10 / 10.1 quote.
    Private Shared Function OnAQueuedLeg(i As OrderPlacementDistributedInput) As Abstracts.Order
        Dim m = NewMaster()
        Dim acct = Abstracts.OrderBase.GetPracticeAccountIDShared()
        Dim root As New Abstracts.Order("MSFT") With {.accountID = acct, .orderType = Abstracts.OrderBase.EnumOrderType.Template, .orderedQuantity = 100}
        Dim leg As New Abstracts.Order("MSFT") With {.accountID = acct, .orderedQuantity = 100}
        root.Add(leg)
        root.SyncIDInfo()
        m.Applications.Order.AddToQue(root)
        With m.DataManager.GetQuoteOrAdd(New Abstracts.Quote("MSFT"))
            .bid = 10D : .ask = 10.1D : .lastTrade = 10.05D : .IsDataReady = True
        End With
        ' The proxy wraps the leg, not the root, and the placement tests read what was placed from
        ' leg.Orders.
        i.AssociatedOrderInfo = New Abstracts.OrderProxy(leg)
        i.garleDor = New AddInConnection(m)
        Return leg
    End Function

    ' The input's own example: 300 shares over 3 linear levels are 100 at each level.
    <Fact>
    Public Sub DistributedPlacementSpreadsTheQuantityItIsGiven()
        Dim i As New OrderPlacementDistributedInput With {.Apply_Quantity = True, .orderedQuantity = 300,
            .Order_Directive = OrderPlacementDistributedInput.EnumOrderDirective.Place_Orders_By_Adding_To_Current_leg}
        Dim leg = OnAQueuedLeg(i)
        Assert.True(New OrderPlacementDistributed().GetData(i).IsValid)
        ' The three child orders land on the leg itself, each 300 / 3 = 100 shares.
        Assert.Equal({100D, 100D, 100D}, leg.Orders.Select(Function(o) o.orderedQuantity))
    End Sub

    ' The stop style from a custom price places stop orders from that price, not limit orders.
    <Fact>
    Public Sub AStopFromACustomPricePlacesStopOrders()
        Dim i As New OrderPlacementDistributedInput With {.Apply_Quantity = True, .orderedQuantity = 300, .Custom_Start_Price = 9.5D,
            .Price_Action_Type_Style = OrderPlacementDistributedInput.EnumPriceActionTypeStyle.Stop_From_Custom_Price,
            .Order_Directive = OrderPlacementDistributedInput.EnumOrderDirective.Place_Orders_By_Adding_To_Current_leg}
        Dim leg = OnAQueuedLeg(i)
        Assert.True(New OrderPlacementDistributed().GetData(i).IsValid)
        Assert.All(leg.Orders, Sub(o) Assert.Equal(Abstracts.OrderBase.EnumPriceType.Stop, o.priceType))
        ' The first stop is the custom 9.5, below the 10 bid, not a price taken from the quote.
        Assert.Equal(9.5D, leg.Orders.First.stopPrice)
    End Sub

    ' Five buy signals five minutes apart (10:00 to 10:20) as the one child of a data miner.
    Private Shared Function FiveSignals() As OccurrencesInput
        Dim s As New SignalOutput
        For i = 0 To 4
            s.Add(New SignalOutputItem(1D, New Date(2026, 1, 5, 10, 5 * i, 0), SignalOutputItem.EnumSignalType.Buy))
        Next
        ' Window_Size and Window_Offset are minutes; Min_Occurrences 2 and Max_Occurrences 3 bound
        ' how many events a window may hold.
        Dim e As New OccurrencesInput With {.Window_Size = 10, .Window_Offset = 10, .Min_Occurrences = 2, .Max_Occurrences = 3}
        e.DataSource.Add(New DataMiningSource With {.DataSource = s, .ConditionStatus = New Abstracts.MarketConditionStatus})
        Return e
    End Function

    ' The offset is ten minutes, not ten events: each event's window runs from 20 to 10 minutes
    ' before it, so the 10:15 event finds two events (10:00, 10:05) and the 10:20 event three.
    <Fact>
    Public Sub AnOffsetInMinutesIsNotComparedWithTheEventCount()
        Dim r = New Occurrences().GetData(FiveSignals())
        Assert.False(r.Errors.HasErrors)
        ' Windows include both ends: the 10:10 event's window, 9:50 to 10:00, holds only 10:00,
        ' one short of the minimum, and the earlier two hold none.
        Assert.Equal({15, 20}, r.Data.Select(Function(d) d.Date.Minute))
    End Sub

    ' An ATR criterion (value 4, Over 1) filters on average true range, not on beta.
    <Fact>
    Public Sub TheAtrCriterionIsSentAsAverageTrueRange()
        Dim i As New FinScanInput With {.ATR = CType(4, FinScanInput.EnumATR)}
        ' GetURL is private, so it is called through reflection with NonPublic and Instance flags;
        ' a rename or new parameter breaks this at run time, not at compile time.
        Dim url = CStr(GetType(FinScanInput).GetMethod("GetURL", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(i, Nothing))
        Assert.EndsWith("&f=ta_averagetruerange_o1", url)
    End Sub

    ' A weekly dataset's symbol reloads as weekly.
    <Fact>
    Public Sub AQuandlSymbolKeepsItsInterval()
        Dim i As New QuandlOnDemandInput With {.Dataset_Code = "DB/SET", .Interval = HistQuoteDataBaseRequest.EnumBarInterval.Bar1W}
        Dim back As New QuandlOnDemandInput
        ' Substring drops the first eight characters, the length of "iqd.qdl.", without checking
        ' them; a shorter symbol would throw, and the rest alone must carry the code and the
        ' weekly interval.
        back.UpdateInputFromQuoteSymbol(i.GetQuoteSymbol.Substring("iqd.qdl.".Length))
        Assert.Equal("DB/SET", back.Dataset_Code)
        Assert.Equal(HistQuoteDataBaseRequest.EnumBarInterval.Bar1W, back.Interval)
    End Sub

    ' A short entered at 100 gets its stop at 105 in stage 1; at 97 the price has left stage 1 for a
    ' Do_Nothing stage 2, which keeps the stop as it would a long's.
    <Fact>
    Public Sub AShortKeepsItsStopInADoNothingStage()
        Dim m = NewMaster()
        Dim q = m.DataManager.GetQuoteOrAdd(New Abstracts.Quote("MSFT"))
        q.lastTrade = 99D : q.IsDataReady = True
        Dim i As New ProfitWrenchInput With {.Symbol = "MSFT", .AssociatedOrderInfo = New Abstracts.OrderProxy(New Abstracts.Order("MSFT"))}
        i.garleDor = New AddInConnection(m)
        ' The entry price and the short side come in through Session under these two keys; the
        ' wrapped order carries neither.
        i.Session("EntryExecutedPrice") = 100D : i.Session("ExecutedOrderWasSoldSHort") = True
        ' Stage 1 snaps the stop to Snap_To_Offset 5 above the 100 entry, 105, above because the
        ' position is short.
        i.Wrenchs.Add(0, New ProfitWrenchStageItem With {.Stage = ProfitWrenchStageItem.EnumStages.Stage_1, .Enabled = True, .Snap_To_Offset = 5D,
            .Stage_Behavior = ProfitWrenchStageItem.EnumStageBehavior.Snap_To_Price_Or_Value, .Range_Type = Abstracts.CommonShared.EnumOperatorTypes.Between,
            .Range_Unit = Enums.EnumAmountUnit.Value, .Stage_Starting_Range_Offset = 0D, .Stage_Ending_Range_Offset = -2D})
        i.Wrenchs.Add(1, New ProfitWrenchStageItem With {.Stage = ProfitWrenchStageItem.EnumStages.Stage_2, .Enabled = True, .Stage_Behavior = ProfitWrenchStageItem.EnumStageBehavior.Do_Nothing})
        Assert.Equal(105D, ProfitWrench.GetDataShared(i).TriggerPrice)
        q.lastTrade = 97D
        Dim r = ProfitWrench.GetDataShared(i)
        ' At 97 the Do_Nothing stage neither meets the price condition nor moves the stop.
        Assert.False(r.PriceConditionMet)
        Assert.Equal(105D, r.TriggerPrice)
    End Sub

    ' Switching the stage makes the form re-read every per-stage field, the ATR and range unit ones too.
    <Fact>
    Public Sub SwitchingTheStageNotifiesEveryStageField()
        Dim i As New ProfitWrenchInput
        Dim changed As New List(Of String)
        AddHandler i.PropertyChanged, Sub(o, a) changed.Add(a.PropertyName)
        i.Stage = ProfitWrenchStageItem.EnumStages.Stage_2
        ' changed must hold all five names; other notifications may come too, and repeats collapse
        ' in the HashSet.
        Assert.Superset(New HashSet(Of String) From {"Range_Unit", "ATR_Factor", "ATR_Minimum", "Selection_Window_Size", "ATR_Time_Span"}, New HashSet(Of String)(changed))
    End Sub

End Class
