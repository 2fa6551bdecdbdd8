Imports A
Imports garleDor.Abstracts
Imports Xunit

' FIX order conversion (A.FixOrderConverter with the FIX messages FixOrder/FixInstrument/
' FixOrderQuantity): what the program sends a FIXML broker and how it reads the broker's orders back
' (TradeKING's order list), and the OAuth signature base a broker request is signed over.
Public Class FixOrderTests
    <Fact>
    Public Sub ABuyToCloseOptionOrderIsSentAsABuyWithItsAccountTypeAndContract()
        Dim q As New Quote("SPY") With {.optionUnderlier = "SPY", .strikePrice = 150D, .OptionType = OptionChainBase.EnumchainType.Call_}
        q.SetExpiration(New Date(2013, 1, 19))
        Dim o As New Order With {.accountID = "A1", .orderAction = OrderBase.enumOrderAction.Buy_Close, .priceType = OrderBase.EnumPriceType.Limit,
                                 .orderTerm = OrderBase.EnumOrderTerm.GTC, .limitPrice = 1.25D, .orderedQuantity = 3, .Quote = q}
        ' Renaming the xmlns attribute leaves the elements without a namespace, so
        ' Element("Order") can find them by their plain names.
        Dim x = XElement.Parse(FixOrderConverter.CreatePlaceOrder(o).Replace("xmlns=", "NX="))
        Dim order = x.Element("Order")
        ' For a GTC limit Buy_Close order, the converter writes TmInForce "1", Typ "2", Side "1"
        ' and AcctTyp "5".
        Assert.Equal("1", order.@TmInForce)
        Assert.Equal("2", order.@Typ)
        Assert.Equal("1", order.@Side)
        Assert.Equal("5", order.@AcctTyp)
        Assert.Equal("A1", order.@Acct)
        ' The limit price goes out as Px, and a limit order carries no StopPx attribute at all.
        Assert.Equal("1.25", order.@Px)
        Assert.Null(order.@StopPx)
        ' The option contract is written as its own Instrmt element, with the security type, the
        ' underlier's symbol and the CFI code.
        Dim i = order.Element("Instrmt")
        Assert.Equal("OPT", i.@SecTyp)
        Assert.Equal("SPY", i.@Sym)
        Assert.Equal("OC", i.@CFI)
        ' The expiration date is written with milliseconds and a fixed -05:00 offset.
        Assert.Equal("2013-01-19T00:00:00.000-05:00", i.@MatDt)
        ' A strike of 150D is written as "150", with no decimal places.
        Assert.Equal("150", i.@StrkPx)
        Assert.Equal("3", order.Element("OrdQty").@Qty)
    End Sub

    <Fact>
    Public Sub ASellToOpenOptionOrderIsSentAsASellThatOpens()
        Dim q As New Quote("SPY") With {.optionUnderlier = "SPY", .strikePrice = 150D, .OptionType = OptionChainBase.EnumchainType.Put_}
        q.SetExpiration(New Date(2013, 1, 19))
        Dim o As New Order With {.accountID = "A1", .orderAction = OrderBase.enumOrderAction.SellToOpen_Option, .priceType = OrderBase.EnumPriceType.Limit,
                                 .limitPrice = 1.25D, .orderedQuantity = 3, .Quote = q}
        ' ToFIXOrder builds the FixOrder object that the XML is made from, so the side and
        ' position effect can be checked before any text is written.
        Dim f = FixOrderConverter.ToFIXOrder(o)
        Assert.Equal(FixOrder.EnumSide.Sell_2, f.Side)
        Assert.Equal(FixOrder.EnumPositionEffect.Open_O, f.PositionEffect)
    End Sub

    <Fact>
    Public Sub ABrokersFilledOptionOrderIsReadBack()
        ' A broker's order as it comes back: Stat "2", Side "5", OrdQty 3 with LeavesQty 0, and no
        ' CFI attribute, so only Desc names the option as a Call.
        Dim x = XElement.Parse("<Order Acct=""A1"" Stat=""2"" Typ=""2"" Side=""5"" Px=""1.25"" OrdID=""9"" TrdDt=""2013-01-02T10:00:00"" LeavesQty=""0"">" &
                               "<Instrmt SecTyp=""OPT"" Sym=""SPY"" Desc=""SPY Jan 19 2013 150.00 Call"" MatDt=""2013-01-19T00:00:00.000-05:00"" StrkPx=""150""/>" &
                               "<OrdQty Qty=""3""/></Order>")
        Dim w As New FixOrder
        w.Load(x)
        ' The test fills the instrument and the quantity from their own elements before
        ' converting.
        w.Instrument.Load(x.Element("Instrmt"))
        w.OrderQty.Load(x.Element("OrdQty"))
        Dim o = FixOrderConverter.ToOrderList(w)
        ' Stat "2" reads as FilledFully and Side "5" as Sell_Open; with 3 ordered and 0 left, the
        ' filled quantity is 3.
        Assert.Equal(OrderBase.EnumOrderStatus.FilledFully, o.orderStatus)
        Assert.Equal(OrderBase.EnumPriceType.Limit, o.priceType)
        Assert.Equal(OrderBase.enumOrderAction.Sell_Open, o.orderAction)
        Assert.Equal("9", o.orderId)
        Assert.Equal(3, o.filledQuantity)
        Assert.Equal(150D, o.strikePrice)
        Assert.Equal(OptionChainBase.EnumchainType.Call_, o.Quote.OptionType)
        ' The expiration day of 19 comes from the MatDt attribute.
        Assert.Equal(19, o.Quote.expirationDay)
    End Sub

    <Fact>
    Public Sub StatusesWithoutAFixValueAreNotSupportedAndUnknownFixStatusesAreUnknown()
        ' A status with no FIX counterpart maps to NotSupported, and a FIX status the program has
        ' no status for maps back to Unknown.
        Assert.Equal(FixOrder.EnumOrdStatus.NotSupported, FixOrderConverter.ToFIXOrderStatus(OrderBase.EnumOrderStatus.NoneSet))
        Assert.Equal(OrderBase.EnumOrderStatus.Unknown, FixOrderConverter.FromFIXOrderStatus(FixOrder.EnumOrdStatus.Replaced_5))
        ' A NotSupported value has no text to send, so the converter gives Nothing.
        Assert.Null(FixOrderConverter.ConvertEnumToValuePart(FixOrder.EnumSide.NotSupported))
    End Sub

    <Fact>
    Public Sub TheETradeSignatureBaseStartsWithTheCallersHttpMethod()
        Dim o As New garleDor.OAuth.SignatureBaseOptions With {.url = New Uri("https://etws.etrade.com/market/rest/productlookup?company=ibm"),
            .consumerKey = "k", .token = "t", .httpMethod = "GET", .timeStamp = "1", .nonce = "n", .signatureType = "HMAC-SHA1"}
        ' The OAuth signature base is the HTTP method, then the percent-encoded URL without its
        ' query, each followed by "&".
        Assert.StartsWith("GET&https%3A%2F%2Fetws.etrade.com%2Fmarket%2Frest%2Fproductlookup&", New garleDor.OAuth.EtradeOAuth().GenerateSignatureBase(o))
        ' Building the base leaves the caller's options unchanged.
        Assert.Equal("GET", o.httpMethod)
    End Sub
End Class
