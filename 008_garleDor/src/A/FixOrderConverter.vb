' Converts orders in both directions between the program's OrderBase/OrderList model and FixOrder,
' and turns outgoing orders into FIXML request strings. ToOrderList and the From* helpers read
' incoming FIX data. ToFIXOrder and the To* helpers build a FixOrder, which CreatePlaceOrder and
' CreateCancelOrder then write into an XDocument: a FIXML root holding an Order or OrdCxlReq
' element, with Instrmt and OrdQty children. FIX enum members carry their wire code after an
' underscore, and ConvertEnumToValuePart pulls that code out for each attribute. The two
' directions are not inverses, because several values collapse; for example, option buys come back
' as plain Buy_Open.
Imports garleDor
Namespace Global.A
Friend Class FixOrderConverter

#Region "Translation (FIX/ORDER)"
    ''' <summary>
    ''' Builds an OrderList from a received FixOrder. Prices are copied as they are and quantities
    ''' are cast to Long. Enum fields go through the From* mappers, so an unmapped FIX value becomes
    ''' that mapper's fallback rather than an error.
    ''' </summary>
    Friend Shared Function ToOrderList(ByVal o As FixOrder) As garleDor.Abstracts.OrderList
        Dim o1 = New garleDor.Abstracts.OrderList()
        With o1
            .accountID = o.Account
            Try
                ' CDate parses TransactTime with the current culture. Any failure, such as an
                ' empty or unparsable value, falls back to the local clock time from Now instead
                ' of throwing.
                .orderExecutedTime = CDate(o.TransactTime)
            Catch ex As Exception
                .orderExecutedTime = Now
            End Try

            ' Placed time is not read from the FIX data; it always equals the executed time chosen
            ' above.
            .orderPlacedTime = .orderExecutedTime
            .orderId = o.OrdID
            .clientOrderId = o.ClOrdID
            .Quote.symbol = o.Instrument.Symbol
            .Quote.symbolDesc = o.Instrument.SymbolDescription

            .orderTerm = FromFixOrderTerm(o.TimeInForce)
            .priceType = FromFixOrderType(o.OrdType)
            .limitPrice = o.Price
            .stopPrice = o.StopPx
            .executedPrice = o.ExecutedPrice
            .orderedQuantity = CType(o.OrderQty.Quantity, Long)
            .orderStatus = FromFIXOrderStatus(o.OrdStatus)

            ' FromFixSide looks only at Side. Every buy therefore comes back as Buy_Open,
            ' including option buys and the Buy_Close orders that ToFIXOrder sends as Buy_1.
            .orderAction = FromFixSide(o)
            .filledQuantity = CType(o.filledQuantity, Long)

            ' Option fields are filled only for option instruments; for stock orders, strike and
            ' expiration keep whatever OrderList holds by default.
            If (o.Instrument.IsOption()) Then
                .strikePrice = o.StrikePrice
                ' This is called on the incoming instrument before its OptionType is copied at the
                ' end of this block, so any change it makes to that instrument is what OrderList
                ' receives.
                o.Instrument.SetOptionTypeBasedOnSymbolDescription()
                ' MaturityDateToDate is evaluated once for each date part. Day, month and year
                ' only agree if each call yields the same date.
                .Quote.expirationDay = o.Instrument.MaturityDateToDate().Day
                .Quote.expirationMonth = o.Instrument.MaturityDateToDate().Month
                .Quote.expirationYear = o.Instrument.MaturityDateToDate().Year

                .Quote.OptionType = o.Instrument.OptionType
            End If

        End With

        Return o1
    End Function

    ''' <summary>
    ''' Maps an action to a FIX position effect. The four Open actions give Open_O, the four Close
    ''' actions give Close_C, and anything else, including NoneSet, gives NoneSet. Only the option
    ''' branch of ToFIXOrder uses it.
    ''' </summary>
    Private Shared Function ToPositionEffect(ByVal action As garleDor.Abstracts.OrderBase.enumOrderAction) As FixOrder.EnumPositionEffect
        Select Case action
            Case garleDor.Abstracts.OrderBase.enumOrderAction.Buy_Open, garleDor.Abstracts.OrderBase.enumOrderAction.Sell_Open, _
            garleDor.Abstracts.OrderBase.enumOrderAction.BuyToOpen_Option, garleDor.Abstracts.OrderBase.enumOrderAction.SellToOpen_Option

                Return FixOrder.EnumPositionEffect.Open_O
            Case garleDor.Abstracts.OrderBase.enumOrderAction.Buy_Close, garleDor.Abstracts.OrderBase.enumOrderAction.Sell_Close, _
            garleDor.Abstracts.OrderBase.enumOrderAction.BuyToClose_Option, garleDor.Abstracts.OrderBase.enumOrderAction.SellToClose_Option

                Return FixOrder.EnumPositionEffect.Close_C
            Case Else
                Return FixOrder.EnumPositionEffect.NoneSet
        End Select
    End Function

    ''' <summary>
    ''' Buy_Close lands in the Sell_2 group here, but ToFIXOrder overrides it to Buy_1 afterwards.
    ''' Sell_Open alone maps to SellShort_5. Unlisted actions give NotSupported, whose name has no
    ''' underscore, so ConvertEnumToValuePart returns Nothing for it.
    ''' </summary>
    Private Shared Function ToFixSide(ByVal action As garleDor.Abstracts.OrderBase.enumOrderAction) As FixOrder.EnumSide
        Select Case action
            Case garleDor.Abstracts.OrderBase.enumOrderAction.Buy_Open, garleDor.Abstracts.OrderBase.enumOrderAction.BuyToOpen_Option, garleDor.Abstracts.OrderBase.enumOrderAction.BuyToClose_Option
                Return FixOrder.EnumSide.Buy_1
            Case garleDor.Abstracts.OrderBase.enumOrderAction.Sell_Close, garleDor.Abstracts.OrderBase.enumOrderAction.Buy_Close, _
            garleDor.Abstracts.OrderBase.enumOrderAction.SellToOpen_Option, garleDor.Abstracts.OrderBase.enumOrderAction.SellToClose_Option
                Return FixOrder.EnumSide.Sell_2
            Case garleDor.Abstracts.OrderBase.enumOrderAction.Sell_Open
                Return FixOrder.EnumSide.SellShort_5
            Case Else
                Return FixOrder.EnumSide.NotSupported
        End Select
    End Function

    ''' <summary>
    ''' StoplimitMOC maps to MarketOnClose_5. Any other price type, such as AllOrNone, gives
    ''' NotSupported, whose wire code comes out as Nothing.
    ''' </summary>
    Private Shared Function ToFixOrderType(ByVal priceType As garleDor.Abstracts.OrderBase.EnumPriceType) As FixOrder.EnumOrderType
        Select Case priceType
            Case garleDor.Abstracts.OrderBase.EnumPriceType.Limit
                Return FixOrder.EnumOrderType.Limit_2
            Case garleDor.Abstracts.OrderBase.EnumPriceType.Market
                Return FixOrder.EnumOrderType.Market_1
            Case garleDor.Abstracts.OrderBase.EnumPriceType.Stop
                Return FixOrder.EnumOrderType.Stop_3
            Case garleDor.Abstracts.OrderBase.EnumPriceType.StopLimit
                Return FixOrder.EnumOrderType.StopLimit_4
            Case garleDor.Abstracts.OrderBase.EnumPriceType.StoplimitMOC
                Return FixOrder.EnumOrderType.MarketOnClose_5
            Case Else
                Return FixOrder.EnumOrderType.NotSupported
        End Select
    End Function

    ''' <summary>
    ''' Unlike the other mappers, this one takes its fallback from the caller; ToFIXOrder passes
    ''' Day_0. AllOrNone has no FIX term of its own here and is sent as Day_0, and FAK shares
    ''' ImmediateOrCancel_3 with ImmediateOrCancel.
    ''' </summary>
    Private Shared Function ToFixOrderTerm(ByVal term As garleDor.Abstracts.OrderBase.EnumOrderTerm, ByVal defaultTerm As FixOrder.EnumOrderTerm) As FixOrder.EnumOrderTerm
        Select Case term
            Case garleDor.Abstracts.OrderBase.EnumOrderTerm.AllOrNone
                Return FixOrder.EnumOrderTerm.Day_0
            Case garleDor.Abstracts.OrderBase.EnumOrderTerm.FAK
                Return FixOrder.EnumOrderTerm.ImmediateOrCancel_3
            Case garleDor.Abstracts.OrderBase.EnumOrderTerm.FillOrKill
                Return FixOrder.EnumOrderTerm.FillOrKill_4
            Case garleDor.Abstracts.OrderBase.EnumOrderTerm.Day
                Return FixOrder.EnumOrderTerm.Day_0
            Case garleDor.Abstracts.OrderBase.EnumOrderTerm.GTC
                Return FixOrder.EnumOrderTerm.GoodTillCancel_1
            Case garleDor.Abstracts.OrderBase.EnumOrderTerm.ImmediateOrCancel
                Return FixOrder.EnumOrderTerm.ImmediateOrCancel_3

            Case Else
                Return defaultTerm
        End Select
    End Function

#End Region

    ''' <summary>
    ''' Builds the outgoing FixOrder that both FIXML builders use. The With block sets the fields
    ''' first; the Buy_Close override and the security type are applied after it, so those later
    ''' assignments win.
    ''' </summary>
    Friend Shared Function ToFIXOrder(ByVal o As garleDor.Abstracts.OrderBase) As FixOrder
        Dim o1 = New FixOrder()
        With o1
            .TimeInForce = ToFixOrderTerm(o.orderTerm, FixOrder.EnumOrderTerm.Day_0)
            .OrdType = ToFixOrderType(o.priceType)
            .Side = ToFixSide(o.orderAction)
            .ClOrdID = o.clientOrderId

            .StopPx = o.stopPrice
            .Price = o.limitPrice
            .Account = o.accountID

            .Instrument.Symbol = o.symbol
            ' CInt raises OverflowException when the ordered quantity lies outside the Integer
            ' range.
            .OrderQty.Quantity = CInt(o.orderedQuantity)

            .OrdStatus = ToFIXOrderStatus(o.orderStatus)
        End With

        ' For Buy_Close, the Sell_2 side computed above is replaced by Buy_1 and AcctTyp is set to
        ' 5, so CreatePlaceOrder writes an AcctTyp attribute for these orders.
        If o.orderAction = garleDor.Abstracts.OrderBase.enumOrderAction.Buy_Close Then
            o1.AcctTyp = 5
            o1.Side = FixOrder.EnumSide.Buy_1
        End If


        ' Every order starts as common stock; only the option branch below changes this.
        o1.Instrument.SecurityType = FixInstrument.EnumSecurityType.CommonStock_CS

        ' The option test here uses the order action, while CreatePlaceOrder checks
        ' o.Quote.IsOption before writing option attributes. An order that passes one test but not
        ' the other gets only part of the option data.
        If garleDor.Abstracts.OrderBase.IsOptionOrderAction(o.orderAction) Then
            o1.Instrument.SecurityType = FixInstrument.EnumSecurityType.Option_OPT

            ' An option type other than Call_ or Put_ leaves CFICode as FixInstrument holds it.
            Select Case o.Quote.OptionType
                Case garleDor.Abstracts.OptionChainBase.EnumchainType.Call_
                    o1.Instrument.CFICode = "OC"
                Case garleDor.Abstracts.OptionChainBase.EnumchainType.Put_
                    o1.Instrument.CFICode = "OP"

            End Select

            o1.Instrument.StrkPx = o.Quote.strikePrice

            Dim d = o.Quote.GetExpiration()
            ' The date parts are zero-padded, and the time is fixed at midnight with a -05:00
            ' offset. For example, month 3 and day 7 give "-03-07T00:00:00.000-05:00".
            o1.Instrument.MaturityDate = $"{d.Year:D4}-{d.Month:D2}-{d.Day:D2}T00:00:00.000-05:00"

            ' Position effect is set only for options; stock orders keep the FixOrder default.
            o1.PositionEffect = ToPositionEffect(o.orderAction)

            o1.Instrument.SecurityType = FixInstrument.EnumSecurityType.Option_OPT
        End If


        Return o1
    End Function

    ''' <summary>
    ''' Builds an OrdCxlReq FIXML string for cancelling o. Unlike CreatePlaceOrder, it sends no
    ''' prices, account type or option fields. It sends only term, type, side, account, original
    ''' order id, security type, symbol and quantity.
    ''' </summary>
    Friend Shared Function CreateCancelOrder(ByVal o As garleDor.Abstracts.OrderBase) As String
        Dim f = ToFIXOrder(o)
        Dim q = f.Instrument
        Dim x = f.OrderQty

        Dim xd = garleDor.Abstracts.CommonShared.CreateNewXDocument()
        Dim x0 = CreateFixmlRoot()
        Dim x1 = garleDor.Abstracts.SuperSubBaseAbstract.CreateNewByName("OrdCxlReq")
        Dim x2 = garleDor.Abstracts.SuperSubBaseAbstract.CreateNewByName("Instrmt")
        Dim x3 = garleDor.Abstracts.SuperSubBaseAbstract.CreateNewByName("OrdQty")

        garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(x1, "TmInForce", ConvertEnumToValuePart(f.TimeInForce))
        garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(x1, "Typ", ConvertEnumToValuePart(f.OrdType))
        garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(x1, "Side", ConvertEnumToValuePart(f.Side))

        ' The order id, not the client id, is carried through ClOrdID into the OrigID attribute.
        ' VB compares an empty string as equal to Nothing, so OrigID is left out when orderId is
        ' null or empty.
        f.ClOrdID = o.orderId
        If f.ClOrdID <> Nothing Then  ' orderId
            garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(x1, "OrigID", f.ClOrdID)
        End If
        garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(x1, "Acct", f.Account)

        garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(x2, "SecTyp", ConvertEnumToValuePart(q.SecurityType))
        garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(x2, "Sym", q.Symbol)

        garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(x3, "Qty", CType(x.Quantity, String))

        x1.Add(x2)
        x1.Add(x3)
        x0.Add(x1)

        xd.Add(x0)

        x1 = Nothing

        Return ToFixmlString(xd)
    End Function

    ''' <summary>
    ''' XDocument.ToString omits the XML declaration, so it is prepended from doc.Declaration, which
    ''' CreateNewXDocument has to supply. The text replace then renames the placeholder attribute to
    ''' xmlns. This gives the root a default namespace declaration in the output string only; the
    ''' elements in memory stay without a namespace.
    ''' </summary>
    Private Shared Function ToFixmlString(ByVal doc As XDocument) As String
        Dim l_sXML As String = doc.Declaration.ToString + doc.ToString.Replace("_xmlns_X", "xmlns")
        Return l_sXML
    End Function

    ''' <summary>
    ''' Puts the namespace URI under the placeholder name _xmlns_X, which ToFixmlString rewrites to
    ''' xmlns when serializing.
    ''' </summary>
    Private Shared Function CreateFixmlRoot() As XElement
        Dim l_xFIXML = garleDor.Abstracts.SuperSubBaseAbstract.CreateNewByName("FIXML")
        garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(l_xFIXML, "_xmlns_X", "http://www.fixprotocol.org/FIXML-5-0-SP2")
        Return l_xFIXML
    End Function

    ''' <summary>
    ''' Builds an Order FIXML string for a new order. Px and StopPx are written only when positive,
    ''' so a market order with both prices at 0 carries neither attribute. Option attributes are
    ''' added only when the quote reports an option.
    ''' </summary>
    Friend Shared Function CreatePlaceOrder(ByVal o As garleDor.Abstracts.OrderBase) As String
        Dim f = ToFIXOrder(o)
        Dim q = f.Instrument
        Dim x = f.OrderQty

        Dim xd = garleDor.Abstracts.CommonShared.CreateNewXDocument()

        Dim x0 = CreateFixmlRoot()
        Dim x1 = garleDor.Abstracts.SuperSubBaseAbstract.CreateNewByName("Order")
        Dim x2 = garleDor.Abstracts.SuperSubBaseAbstract.CreateNewByName("Instrmt")
        Dim x3 = garleDor.Abstracts.SuperSubBaseAbstract.CreateNewByName("OrdQty")

        garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(x1, "TmInForce", ConvertEnumToValuePart(f.TimeInForce))
        garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(x1, "Typ", ConvertEnumToValuePart(f.OrdType))
        garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(x1, "Side", ConvertEnumToValuePart(f.Side))

        ' ClOrdID is blanked here, and VB treats an empty string as equal to Nothing, so the
        ' OrigID attribute is not written for a new order.
        f.ClOrdID = ""
        If f.ClOrdID <> Nothing Then
            garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(x1, "OrigID", f.ClOrdID)
        End If

        garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(x1, "Acct", f.Account)

        If f.Price > 0 Then
            garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(x1, "Px", CType(f.Price, String))
        End If


        If f.StopPx > 0 Then
            garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(x1, "StopPx", CType(f.StopPx, String))
        End If


        ' ToFIXOrder sets AcctTyp to 5 for Buy_Close orders; otherwise it keeps the FixOrder
        ' default, and the attribute is skipped whenever that value equals Nothing.
        If f.AcctTyp <> Nothing Then
            garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(x1, "AcctTyp", f.AcctTyp)
        End If

        garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(x2, "SecTyp", ConvertEnumToValuePart(q.SecurityType))
        garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(x2, "Sym", q.Symbol)
        If o.Quote.IsOption Then
            garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(x2, "CFI", q.CFI)
            garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(x2, "MatDt", q.MatDt)
            garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(x2, "StrkPx", CType(q.StrkPx, String))
        End If

        garleDor.Abstracts.SuperSubBaseAbstract.SaveAttributeShared(x3, "Qty", CType(x.Quantity, String))

        x1.Add(x2)
        x1.Add(x3)
        x0.Add(x1)

        xd.Add(x0)


        x1 = Nothing
        x3 = Nothing

        x2 = Nothing
        x0 = Nothing

        Return ToFixmlString(xd)
    End Function

    ''' <summary>
    ''' Each typed overload passes the enum member's name to the string overload, so the text after
    ''' the underscore becomes the attribute value.
    ''' </summary>
    Friend Shared Function ConvertEnumToValuePart(ByVal o As FixOrder.EnumOrderType) As String
        Return ConvertEnumToValuePart(o.ToString())
    End Function

    Friend Shared Function ConvertEnumToValuePart(ByVal o As FixOrder.EnumSide) As String
        Return ConvertEnumToValuePart(o.ToString())
    End Function

    Friend Shared Function ConvertEnumToValuePart(ByVal o As FixInstrument.EnumSecurityType) As String
        Return ConvertEnumToValuePart(o.ToString())
    End Function

    Friend Shared Function ConvertEnumToValuePart(ByVal o As FixOrder.EnumOrderTerm) As String
        Return ConvertEnumToValuePart(o.ToString())
    End Function

    ''' <summary>
    ''' Returns the piece between the first and second underscore. For example, "Limit_2" gives "2"
    ''' and "Open_O" gives "O", while "NotSupported" or "NoneSet" gives Nothing.
    ''' </summary>
    Friend Shared Function ConvertEnumToValuePart(ByVal o As String) As String
        If o = Nothing Then Return Nothing

        Try
            ' Split always returns at least one piece, so this test passes. For a name without an
            ' underscore, index 1 throws, and the Catch turns that into Nothing.
            If o.Split("_"c).Length > 0 Then
                Return o.Split("_"c)(1)
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only Day_0, FillOrKill_4, GoodTillCancel_1 and ImmediateOrCancel_3 map back; every other FIX
    ''' term gives NoneSet.
    ''' </summary>
    Private Shared Function FromFixOrderTerm(ByVal term As FixOrder.EnumOrderTerm) As garleDor.Abstracts.OrderBase.EnumOrderTerm
        Select Case term
            Case FixOrder.EnumOrderTerm.Day_0
                Return garleDor.Abstracts.OrderBase.EnumOrderTerm.Day
            Case FixOrder.EnumOrderTerm.FillOrKill_4
                Return garleDor.Abstracts.OrderBase.EnumOrderTerm.FillOrKill
            Case FixOrder.EnumOrderTerm.GoodTillCancel_1
                Return garleDor.Abstracts.OrderBase.EnumOrderTerm.GTC
            Case FixOrder.EnumOrderTerm.ImmediateOrCancel_3
                Return garleDor.Abstracts.OrderBase.EnumOrderTerm.ImmediateOrCancel
            Case Else
                Return garleDor.Abstracts.OrderBase.EnumOrderTerm.NoneSet
        End Select
    End Function

    ''' <summary>
    ''' Unrecognized FIX order types fall through to AllOrNone rather than to a NoneSet value.
    ''' </summary>
    Private Shared Function FromFixOrderType(ByVal orderType As FixOrder.EnumOrderType) As garleDor.Abstracts.OrderBase.EnumPriceType
        Select Case orderType
            Case FixOrder.EnumOrderType.Limit_2
                Return garleDor.Abstracts.OrderBase.EnumPriceType.Limit
            Case FixOrder.EnumOrderType.Market_1
                Return garleDor.Abstracts.OrderBase.EnumPriceType.Market
            Case FixOrder.EnumOrderType.Stop_3
                Return garleDor.Abstracts.OrderBase.EnumPriceType.Stop
            Case FixOrder.EnumOrderType.StopLimit_4
                Return garleDor.Abstracts.OrderBase.EnumPriceType.StopLimit
            Case FixOrder.EnumOrderType.MarketOnClose_5
                Return garleDor.Abstracts.OrderBase.EnumPriceType.StoplimitMOC
            Case Else
                Return garleDor.Abstracts.OrderBase.EnumPriceType.AllOrNone
        End Select
    End Function


    ' convert ordstatus real to OMS Xdesk
    Friend Shared Function FromFIXOrderStatus(ByVal e As FixOrder.EnumOrdStatus) As garleDor.Abstracts.OrderBase.EnumOrderStatus
        ' DoneForDay_3, Suspended_9 and Rejected_8 all become Rejected, while Stopped_7 and
        ' UnderReview become NoneSet. Replaced_5 has an empty Case, so it and any unlisted status
        ' reach the Unknown return after the Select.
        Select Case e
            Case FixOrder.EnumOrdStatus.New_0
                Return garleDor.Abstracts.OrderBase.EnumOrderStatus.Submitted
            Case FixOrder.EnumOrdStatus.Canceled_4
                Return garleDor.Abstracts.OrderBase.EnumOrderStatus.Cancelled
            Case FixOrder.EnumOrdStatus.Expired_C
                Return garleDor.Abstracts.OrderBase.EnumOrderStatus.Expired
            Case FixOrder.EnumOrdStatus.PendingCancel_6
                Return garleDor.Abstracts.OrderBase.EnumOrderStatus.PendingCancel
            Case FixOrder.EnumOrdStatus.DoneForDay_3, FixOrder.EnumOrdStatus.Suspended_9, FixOrder.EnumOrdStatus.Rejected_8
                Return garleDor.Abstracts.OrderBase.EnumOrderStatus.Rejected
            Case FixOrder.EnumOrdStatus.Filled_2
                Return garleDor.Abstracts.OrderBase.EnumOrderStatus.FilledFully
            Case FixOrder.EnumOrdStatus.Stopped_7, FixOrder.EnumOrdStatus.UnderReview
                Return garleDor.Abstracts.OrderBase.EnumOrderStatus.NoneSet
            Case FixOrder.EnumOrdStatus.PartiallyFilled_1
                Return garleDor.Abstracts.OrderBase.EnumOrderStatus.FilledPartially
            Case FixOrder.EnumOrdStatus.Replaced_5
        End Select
        Return garleDor.Abstracts.OrderBase.EnumOrderStatus.Unknown
    End Function

    ' convert ordstatus from OMS Xdesk to real
    Friend Shared Function ToFIXOrderStatus(ByVal e As garleDor.Abstracts.OrderBase.EnumOrderStatus) As FixOrder.EnumOrdStatus
        ' Only the seven listed statuses map to FIX. Any other status, including Unknown and
        ' NoneSet, gives NotSupported, which ConvertEnumToValuePart would turn into Nothing.
        Select Case e
            Case garleDor.Abstracts.OrderBase.EnumOrderStatus.Submitted
                Return FixOrder.EnumOrdStatus.New_0
            Case garleDor.Abstracts.OrderBase.EnumOrderStatus.Cancelled
                Return FixOrder.EnumOrdStatus.Canceled_4
            Case garleDor.Abstracts.OrderBase.EnumOrderStatus.Expired
                Return FixOrder.EnumOrdStatus.Expired_C
            Case garleDor.Abstracts.OrderBase.EnumOrderStatus.PendingCancel
                Return FixOrder.EnumOrdStatus.PendingCancel_6
            Case garleDor.Abstracts.OrderBase.EnumOrderStatus.Rejected
                Return FixOrder.EnumOrdStatus.Rejected_8
            Case garleDor.Abstracts.OrderBase.EnumOrderStatus.FilledFully
                Return FixOrder.EnumOrdStatus.Filled_2
            Case garleDor.Abstracts.OrderBase.EnumOrderStatus.FilledPartially
                Return FixOrder.EnumOrdStatus.PartiallyFilled_1
            Case Else
                Return FixOrder.EnumOrdStatus.NotSupported
        End Select
    End Function

    ' convert orderaction from FIX to OMS Xdesk
    Private Shared Function FromFixSide(ByVal order As FixOrder) As garleDor.Abstracts.OrderBase.enumOrderAction
        ' Takes the whole FixOrder but reads only Side. SellShort_5 becomes Sell_Open, and any
        ' unlisted side gives NoneSet.
        Select Case order.Side
            Case FixOrder.EnumSide.Buy_1
                Return garleDor.Abstracts.OrderBase.enumOrderAction.Buy_Open
            Case FixOrder.EnumSide.Sell_2
                Return garleDor.Abstracts.OrderBase.enumOrderAction.Sell_Close
            Case FixOrder.EnumSide.SellShort_5
                Return garleDor.Abstracts.OrderBase.enumOrderAction.Sell_Open
            Case Else
                Return garleDor.Abstracts.OrderBase.enumOrderAction.NoneSet
        End Select
    End Function

End Class
End Namespace
