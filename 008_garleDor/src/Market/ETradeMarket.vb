' Turns orders and market-data queries into signed requests for the broker's REST service, without
' sending them. MarketData wraps a broker object that supplies the consumer key and secret and the
' access token and secret. Placing and cancelling an order each return an OrderProcessParameters
' that holds the endpoint URL, an OAuth Authorization header signed for POST, and an XML body. The
' lookup methods instead return one GET URL with the OAuth values added to its query string.
' PlaceOrder first applies the order's last-moment rules, then branches on option versus equity
' and on new versus modified, which decides both the endpoint and the XML root elements. Each
' request draws a fresh timestamp and nonce, and the same pair must appear in both the signature
' and the values sent.
Imports garleDor.OAuth
Imports System.Text
Imports garleDor.Market
Imports garleDor.OAuthSilverLight

Namespace Market

    ''' <summary>
    '''     this class encapsulates the various order url and parameters prior to a web request 
    '''     also works as the DTO between the broker and the process of placing orders
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class OrderProcessParameters

#Region "Attributes"

        ''' <summary>
        ''' Request body to send; for orders and cancels it is the XML built by MarketData, assigned
        ''' after the request has been signed.
        ''' </summary>
        Friend Data As String
        ''' <summary>
        ''' Absolute escaped form of the signed endpoint, taken from Uri.AbsoluteUri.
        ''' </summary>
        Friend URL As String
        ''' <summary>
        ''' Holds the same OAuth header text that is also stored under the Authorization key of
        ''' Headers, kept as a plain string for callers that set the header themselves.
        ''' </summary>
        Friend authHeader As String
        ''' <summary>
        ''' Backing store for Headers; it stays Nothing until the property is first read.
        ''' </summary>
        Private _Headers As System.Net.WebHeaderCollection

#End Region

#Region "Properties"

        ''' <summary>
        ''' Created on first read of Errors, so the property never returns Nothing to a caller.
        ''' </summary>
        Private _Errors As garleDor.Abstracts.Errors
        <System.ComponentModel.Bindable(False)>
        <System.ComponentModel.DataAnnotations.Display(AutoGenerateField:=False)>
        Public ReadOnly Property Errors() As garleDor.Abstracts.Errors
            Get
                If _Errors Is Nothing Then
                    _Errors = New garleDor.Abstracts.Errors
                End If
                Return _Errors
            End Get
        End Property

        ''' <summary>
        ''' Friend, so only code in this assembly can add headers; MarketData writes the
        ''' Authorization entry through it.
        ''' </summary>
        Friend ReadOnly Property Headers As System.Net.WebHeaderCollection
            Get
                If _Headers Is Nothing Then
                    _Headers = New System.Net.WebHeaderCollection
                End If
                Return _Headers
            End Get
        End Property

        Public Property Method As String

#End Region

    End Class

    ''' <summary>
    '''     Marketdata cotains etrade api call and url
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class MarketData

#Region "ATTRIBUTES"

        Private oauth As New OAuthSilverLight.OAuthBase
        ''' <summary>
        ''' Source of the consumer key and secret, the access token and secret, and the verifier for
        ''' every signed request. It is set once by the constructor and read at each call, so the
        ''' credentials used are those the broker holds when the request is built.
        ''' </summary>
        Private Broker As DataProvider.BrokersInternalBase

#End Region

#Region "THREAD_SENSITIVE"

        ''' <summary>
        ''' Builds the cancel body from the order's account ID and order number. The order number is
        ''' read through a cast to OrderBaseSupersub, so an order of another type throws
        ''' InvalidCastException here.
        ''' </summary>
        Private Function MarketData_CancelOrderData_Generate _
            (ByVal routing As String, ByVal order As Abstracts.OrderBase) As String
            Dim sb As New StringBuilder
            With sb
                .Append("<cancelOrder xmlns='http://order.etws.etrade.com'>")
                .Append("<cancelOrderRequest>")
                .Append("<accountId>" & CType(order, Abstracts.OrderBase).accountID & "</accountId>")
                .Append(
                    "<orderNum>" & CType(order, Abstracts.OrderBaseSupersub).orderId &
                    "</orderNum>")
                .Append("</cancelOrderRequest>")
                .Append("</cancelOrder>")
            End With
            Return sb.ToString
        End Function

#Region "WEB REQUESTS"

        ''' <summary>
        ''' Signs a request to the given address as POST with the broker's stored consumer and
        ''' access credentials; all order placement and cancellation pass through here. The string
        ''' must be an absolute URI, or the Uri constructor throws.
        ''' </summary>
        Private Function MarketData_webRequestSignature_Get(ByVal uri As String) As OrderProcessParameters

            Dim pms As OrderProcessParameters = _
            MarketData_webRequestSignature_Get(New System.Uri(uri),
                                                     Broker.OAuth_Consumer_Key,
                                                     Broker.OAuth_Consumer_Secret, Broker.OAuth_Token, _
                                                     Broker.OAuth_Token_Secret, "POST")

            Return pms
        End Function

        ''' <summary>
        ''' Returns an OrderProcessParameters with its URL and Authorization header filled in and
        ''' the body left for the caller. Timestamp and nonce are drawn once and used both for the
        ''' signature and in the header. The server recomputes the signature from the header values,
        ''' so any mismatch would make it fail.
        ''' </summary>
        Private Function MarketData_webRequestSignature_Get _
            (ByVal url As System.Uri, ByVal oauth_consumer_key As String, ByVal _
                oauth_consumer_secret As String, _
             ByVal oauth_access_token As String, ByVal oauth_access_secret As String, ByVal oauth_http_method As String _
            ) As OrderProcessParameters

            ' Passed to GenerateSignature in the normalized-URL and request-parameter positions;
            ' their values after the call are not read here.
            Dim nUrl As String = ""
            Dim rParams As String = ""
            Dim oVer As String = "1.0"
            ' Timestamp and nonce come from the garleDor.OAuth helper, while the signature comes
            ' from the OAuthSilverLight helper. The two agree only because the same values are
            ' handed to both.
            Dim timestamp As String = garleDor.OAuth.OAuthBase.GenerateTimeStamp
            Dim nonce As String = garleDor.OAuth.OAuthBase.GenerateNonce
            Dim signature_method As String = "HMAC-SHA1"
            Dim signature As String = OAuthSilverLight.OAuthBase.GenerateSignature _
                (url, oauth_consumer_key, oauth_consumer_secret, oauth_access_token,
                 oauth_access_secret, oauth_http_method, timestamp, nonce, rParams, nUrl, Nothing)

            Dim headerString As New StringBuilder

            With headerString

                ' Follows the OAuth header form: the scheme word, then key="value" pairs, each
                ' written with a trailing comma.
                .Append("OAuth ")

                .AppendFormat("oauth_consumer_key=""{0}"",", oauth_consumer_key)

                .AppendFormat("oauth_token=""{0}"",", oauth_access_token)

                .AppendFormat("oauth_signature_method=""{0}"",", signature_method)

                ' Only the signature is percent-encoded here; the key, token, timestamp and nonce
                ' are written as they are.
                .AppendFormat("oauth_signature=""{0}"",", garleDor.OAuth.OAuthBase.UrlEncode(signature))

                .AppendFormat("oauth_timestamp=""{0}"",", timestamp)

                .AppendFormat("oauth_nonce=""{0}"",", nonce)

                .AppendFormat("oauth_version=""{0}"",", oVer)

            End With

            Dim pms As New OrderProcessParameters
            ' AbsoluteUri gives the escaped absolute form of the address, which is what the
            ' signature was computed over.
            pms.URL = url.AbsoluteUri
            pms.authHeader = headerString.ToString
            ' The header is stored both here and in authHeader. The two hold the same text at this
            ' point but are not linked afterwards.
            pms.Headers(Net.HttpRequestHeader.Authorization) = headerString.ToString

            Return pms
        End Function

#End Region

#End Region

#Region "METHODS"

        ''' <summary>
        '''     the market data needs to issue the API call tologetoher with the complete response to be parsed into our 
        '''     ionOrder
        ''' </summary>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Sub New(ByVal e As DataProvider.BrokersInternalBase)
            ' Only the broker is stored; every signing method reads its credentials at call time.
            Me.Broker = e
        End Sub


        ''' <summary>
        ''' Entry point for sending an order. The order's own last-moment rules run before any field
        ''' is read, so whatever they change is what the body records. Quote must not be Nothing,
        ''' because Quote.IsOption picks the option or the equity builder.
        ''' </summary>
        Friend Function PlaceOrder(ByVal o As Abstracts.Order) As OrderProcessParameters
            o.ApplyRulesJustBeforeOrderPlacement()
            If o.Quote.IsOption Then
                Return PlaceOptionOrder(o)
            Else
                Return PlaceEquityOrder(o)
            End If
        End Function


        ''' <summary>
        ''' A modified order goes to the change endpoint, and its body gets the change root elements
        ''' and the order number. The body is built with "place", never "preview".
        ''' </summary>
        Private Function PlaceOptionOrder(ByVal o As Abstracts.Order) As OrderProcessParameters
            Dim url As String
            If o.IsModifiedOrder Then
                url = "https://etws.etrade.com/order/rest/placechangeoptionorder"
            Else
                url = "https://etws.etrade.com/order/rest/placeoptionorder"
            End If
            ' The signature covers only the URL and the method; the XML body assigned next is not
            ' part of it.
            Dim pms As OrderProcessParameters = MarketData_webRequestSignature_Get(url)
            pms.Data = PlaceOptionOrder_bd_Generate("place", o)
            Return pms
        End Function

        ''' <summary>
        ''' Same flow as PlaceOptionOrder, using the equity endpoints and body builder.
        ''' </summary>
        Private Function PlaceEquityOrder(ByVal o As Abstracts.Order) As OrderProcessParameters
            Dim url As String
            If o.IsModifiedOrder Then
                url = "https://etws.etrade.com/order/rest/placechangeequityorder"
            Else
                url = "https://etws.etrade.com/order/rest/placeequityorder"
            End If
            Dim pms As OrderProcessParameters = MarketData_webRequestSignature_Get(url)
            pms.Data = PlaceEquityOrder_bd_Generate("place", o)
            Return pms
        End Function

        ''' <summary>
        ''' Cancellation uses one endpoint for both options and equities; the body needs only the
        ''' account and the order number.
        ''' </summary>
        Friend Function CancelOrder(ByVal o As Abstracts.OrderBase) As OrderProcessParameters
            Dim url As String = "https://etws.etrade.com/order/rest/cancelorder"
            Dim pms As OrderProcessParameters = MarketData_webRequestSignature_Get(url)
            pms.Data = MarketData_CancelOrderData_Generate("Cancel", o)
            Return pms
        End Function

        ''' <summary>
        '''     https://etwssandbox.etrade.com/order/rest/placeoptionorder
        ''' </summary>
        ''' <param name="routingDestination"></param>
        ''' <param name="ionOrder"></param>
        ''' <returns></returns>
        Private Function PlaceOptionOrder_bd_Generate _
            (ByVal routingDestination As String, ByVal ionOrder As Abstracts.Order) As String
            ' Builds the body as one string. The opening wrapper chosen here must match the
            ' closing wrapper chosen at the end, so both branches must change together. A modified
            ' order gets placeChangeOptionOrder around changeOptionOrderRequest; otherwise
            ' "preview" or "place" picks the root element and OptionOrderRequest sits inside it.
            Dim strXML As New StringBuilder
            If ionOrder.IsModifiedOrder Then
                strXML.Append("<placeChangeOptionOrder xmlns=""http://order.etws.etrade.com"">")
                strXML.Append("<changeOptionOrderRequest>")
            Else
                ' With no wildcard characters in the pattern, Like matches only the same text.
                ' Under the default binary compare, "Place" matches neither branch, and the body
                ' then has no root element, only OptionOrderRequest.
                If routingDestination Like "preview" Then
                    strXML.Append("<PreviewOptionOrder xmlns=""http://order.etws.etrade.com"">")
                ElseIf routingDestination Like "place" Then
                    strXML.Append("<PlaceOptionOrder xmlns=""http://order.etws.etrade.com"">")
                End If
                strXML.Append("<OptionOrderRequest>")
            End If

            strXML.Append("<accountId>" & CType(ionOrder, Abstracts.OrderBase).accountID & "</accountId>")

            If ionOrder.IsModifiedOrder Then
                ' The order number identifies the existing order the change applies to. The order
                ' must also be an OrderBaseSupersub, or the cast throws.
                strXML.Append("<orderNum>" & CType(ionOrder, Abstracts.OrderBaseSupersub).orderId & "</orderNum>")
            End If

            ' Prices go through the Decimal overload, so a limit price of 0 gives
            ' <limitPrice></limitPrice> and no zero value is sent.
            strXML.Append(PlaceOrder_bd_Generate_p("limitPrice", [Convert].ToDecimal(ionOrder.limitPrice)))

            strXML.Append(PlaceOrder_bd_Generate_p("stopPrice", [Convert].ToDecimal(ionOrder.stopPrice)))

            ' stopLimitPrice is always sent empty; no field of the order feeds it.
            strXML.Append("<stopLimitPrice></stopLimitPrice>")


            ' In the option body a false allOrNone is sent as an empty element, and a true one as
            ' True. The equity body always writes the value, so it sends False as well.
            If ionOrder.allOrNone Then
                strXML.Append("<allOrNone>" & CType(ionOrder, Abstracts.OrderBase).allOrNone.ToString & _
                              "</allOrNone>")
            Else
                strXML.Append("<allOrNone></allOrNone>")
            End If

            ' Quantity is inserted with the default string conversion; no check for zero or
            ' negative is made here.
            strXML.Append("<quantity>" & CType(ionOrder, Abstracts.OrderBase).orderedQuantity & "</quantity>")

            ' CSng and Convert.ToSingle select the Single overload of the helper, so a zero
            ' reserve value also yields an empty element.
            strXML.Append(PlaceOrder_bd_Generate_p("reserveOrder", CSng(ionOrder.reserveOrder)))

            strXML.Append(PlaceOrder_bd_Generate_p("reserveQuantity", [Convert].ToSingle(ionOrder.reserveQuantity)))

            strXML.Append("<symbolInfo>")
            ' The option contract is described by its underlier, call or put, strike and
            ' expiration parts, where the equity body sends one symbol.
            strXML.Append("<symbol>" & ionOrder.Quote.optionUnderlier & "</symbol>")
            ' ChainTypeToString gives the call or put text, which is uppercased before it is sent.
            strXML.Append("<callOrPut>" & _
                          Abstracts.OptionChainBase.ChainTypeToString(ionOrder.Quote.OptionType).ToUpper & _
                          "</callOrPut>")
            strXML.Append("<strikePrice>" & ionOrder.Quote.strikePrice & "</strikePrice>")
            strXML.Append("<expirationYear>" & ionOrder.Quote.expirationYear & "</expirationYear>")
            strXML.Append("<expirationMonth>" & ionOrder.Quote.expirationMonth & "</expirationMonth>")
            strXML.Append("<expirationDay>" & ionOrder.Quote.expirationDay & "</expirationDay>")
            strXML.Append("</symbolInfo>")


            ' Enumerated fields go out as their member names from ToString, so renaming an enum
            ' member changes the text sent.
            strXML.Append("<orderAction>" & ionOrder.orderAction.ToString & "</orderAction>")
            strXML.Append("<priceType>" & ionOrder.priceType.ToString & "</priceType>")
            ' This is the order's own routingDestination field. The method parameter of the same
            ' name only picks the root element.
            strXML.Append("<routingDestination>" &
                          CType(ionOrder, Abstracts.OrderBaseSupersub).routingDestination.ToString & _
                          "</routingDestination>")
            strXML.Append("<marketSession>" & ionOrder.marketSession.ToString & "</marketSession>")
            strXML.Append("<orderTerm>" & ionOrder.orderTerm.ToString & "</orderTerm>")
            ' clientOrderId is read through the OrderBaseSupersub cast, like orderId and
            ' routingDestination.
            strXML.Append("<clientOrderId>" & CType(ionOrder, Abstracts.OrderBaseSupersub).clientOrderId &
                          "</clientOrderId>")

            ' Closing tags are written in reverse order of the opening ones, using the same
            ' IsModifiedOrder and routingDestination tests.
            If ionOrder.IsModifiedOrder Then
                strXML.Append("</changeOptionOrderRequest>")
                strXML.Append("</placeChangeOptionOrder>")
            Else
                strXML.Append("</OptionOrderRequest>")
                If routingDestination Like "preview" Then
                    strXML.Append("</PreviewOptionOrder>")
                ElseIf routingDestination Like "place" Then
                    strXML.Append("</PlaceOptionOrder>")
                End If
            End If

            Return strXML.ToString
        End Function

        ''' <summary>
        '''     Private Function to Generate Equity Order Body Data
        ''' </summary>
        ''' <param name="routingDestination">Routing Destination</param>
        ''' <param name="ionOrder">Ordersince ionOrder</param>
        ''' <returns></returns>
        ''' <remarks>
        ''' 1. Modification apply to ETrade
        ''' 
        ''' 'http://code.google.com/p/etrade-api-resources/wiki/previewModifyEquityOrder
        ''' 'http://code.google.com/p/etrade-api-resources/wiki/placeModifyEquityOrder
        ''' 
        ''' 2. Updated to Support Modification
        ''' 
        ''' if CType(ionOrder, Abstracts.OrderBase).IsModifiedOrder then this is modification order
        ''' https://etwssandbox.etrade.com/order/rest/placeequityorder
        ''' </remarks>
        Private Function PlaceEquityOrder_bd_Generate _
            (ByVal routingDestination As String, ByVal ionOrder As Abstracts.Order) As String

            ' Same layout as the option body, except that the instrument is a single symbol
            ' element and allOrNone is always written.
            Dim strXML As New StringBuilder

            'Support ETrade Order Modification 
            If ionOrder.IsModifiedOrder Then
                strXML.Append("<placeChangeEquityOrder xmlns=""http://order.etws.etrade.com"">")
                strXML.Append("<changeEquityOrderRequest>")
            Else
                If routingDestination Like "preview" Then
                    strXML.Append("<PreviewEquityOrder xmlns=""http://order.etws.etrade.com"">")
                ElseIf routingDestination Like "place" Then
                    strXML.Append("<PlaceEquityOrder xmlns=""http://order.etws.etrade.com"">")
                End If
                strXML.Append("<EquityOrderRequest>")
            End If

            strXML.Append("<accountId>" & CType(ionOrder, Abstracts.OrderBase).accountID & "</accountId>")

            ' This test and the closing one must agree with the opening IsModifiedOrder test for
            ' the XML to nest properly.
            If CType(ionOrder, Abstracts.OrderBase).IsModifiedOrder Then
                strXML.Append("<orderNum>" & CType(ionOrder, Abstracts.OrderBaseSupersub).orderId & "</orderNum>")
            End If

            strXML.Append(PlaceOrder_bd_Generate_p("limitPrice", [Convert].ToDecimal(ionOrder.limitPrice)))

            strXML.Append(PlaceOrder_bd_Generate_p("stopPrice", [Convert].ToDecimal(ionOrder.stopPrice)))

            strXML.Append("<stopLimitPrice></stopLimitPrice>")

            ' Always written, so a false value goes out as False rather than as an empty element.
            strXML.Append("<allOrNone>" & CType(ionOrder, Abstracts.OrderBase).allOrNone.ToString & _
                          "</allOrNone>")

            strXML.Append("<quantity>" & CType(ionOrder, Abstracts.OrderBase).orderedQuantity & "</quantity>")

            strXML.Append(PlaceOrder_bd_Generate_p("reserveOrder", CSng(ionOrder.reserveOrder)))

            strXML.Append(PlaceOrder_bd_Generate_p("reserveQuantity", [Convert].ToSingle(ionOrder.reserveQuantity)))


            ' The equity instrument is just the order's symbol; no symbolInfo block is written.
            strXML.Append("<symbol>" & ionOrder.symbol & "</symbol>")
            strXML.Append("<orderAction>" & ionOrder.orderAction.ToString & "</orderAction>")
            strXML.Append("<priceType>" & ionOrder.priceType.ToString & "</priceType>")
            strXML.Append("<routingDestination>" &
                          CType(ionOrder, Abstracts.OrderBaseSupersub).routingDestination.ToString & _
                          "</routingDestination>")
            strXML.Append("<marketSession>" & ionOrder.marketSession.ToString & "</marketSession>")
            strXML.Append("<orderTerm>" & ionOrder.orderTerm.ToString & "</orderTerm>")
            strXML.Append("<clientOrderId>" & CType(ionOrder, Abstracts.OrderBaseSupersub).clientOrderId &
                          "</clientOrderId>")

            'Support ETrade Order Modification
            If CType(ionOrder, Abstracts.OrderBase).IsModifiedOrder Then
                strXML.Append("</changeEquityOrderRequest>")
                strXML.Append("</placeChangeEquityOrder>")
            Else
                strXML.Append("</EquityOrderRequest>")
                If routingDestination Like "preview" Then
                    strXML.Append("</PreviewEquityOrder>")
                ElseIf routingDestination Like "place" Then
                    strXML.Append("</PlaceEquityOrder>")
                End If
            End If
            Return strXML.ToString
        End Function

        ''' <summary>
        '''     Documentation
        ''' </summary>
        ''' <param name="company"></param>
        ''' <param name="type"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ''' <exception cref="ArgumentNullException"></exception>
        ''' <exception cref="ArgumentException"></exception>
        Friend Function ProductLookup(ByVal company As String, ByVal type As String) As String
            ' Uses the broker's stored access token and secret; the explicit overload below does
            ' the work.
            Return _
                ProductLookup(Broker.OAuth_Token, Broker.OAuth_Token_Secret, company, type)
        End Function

        ''' <summary>
        '''     Documentation
        ''' </summary>
        ''' <param name="oauth_access_token"></param>
        ''' <param name="oauth_access_secret"></param>
        ''' <param name="company"></param>
        ''' <param name="type"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ''' <exception cref="ArgumentNullException"></exception>
        ''' <exception cref="ArgumentException"></exception>
        Friend Function ProductLookup(ByVal oauth_access_token As String, ByVal oauth_access_secret As String, _
                                      ByVal company As String, ByVal type As String) As String
            'EQ
            'Equity
            'ETF
            'Exchange Traded Fund
            'MF
            'Mutual Fund
            'INDX
            'Index

            Dim urlbuilder As String = "https://etws.etrade.com/market/rest/productlookup"

            ' Timestamp and nonce are drawn before the inputs are checked, so an early return
            ' simply discards them.
            Dim timeStamp As String = garleDor.OAuth.OAuthBase.GenerateTimeStamp()
            Dim nonce As String = garleDor.OAuth.OAuthBase.GenerateNonce()

            ' These start as Nothing and are passed to GenerateSignature; their values after the
            ' call are not read here.
            Dim normalizedUrl As String = Nothing
            Dim normalizedRequestParameters As String = Nothing
            Dim sig As String = Nothing
            Dim oauth_callback As String = Nothing
            Dim signature As String

            ' An empty company or an empty type returns Nothing instead of throwing. An unknown
            ' type, by contrast, throws ArgumentException.
            If String.IsNullOrEmpty(company) Then
                Return Nothing
            Else
                ' company is percent-encoded before it is appended.
                urlbuilder += "?" & "company=" & garleDor.OAuth.OAuthBase.UrlEncode(company)
                If String.IsNullOrEmpty(type) Then
                    Return Nothing
                Else
                    ' Under the default binary compare only the exact codes pass, so "eq" or
                    ' "Equity" is rejected. The type is then appended in its fixed upper-case
                    ' form.
                    If type Like "EQ" Then
                        urlbuilder += "&type=EQ"
                    ElseIf type Like "ETF" Then
                        urlbuilder += "&type=ETF"
                    ElseIf type Like "MF" Then
                        urlbuilder += "&type=MF"
                    ElseIf type Like "INDX" Then
                        urlbuilder += "&type=INDX"
                    Else
                        Throw New ArgumentException("type must be either EQ or ETF or MF or INDX")
                    End If
                End If

                ' The signature is computed over this Uri, which already holds company and type,
                ' so those query values are part of what is signed. The OAuth values added
                ' afterwards must use the same timestamp and nonce.
                Dim u As New Uri(urlbuilder)
                signature = OAuthSilverLight.OAuthBase.GenerateSignature(u,
                                              Broker.OAuth_Consumer_Key, Broker.OAuth_Consumer_Secret,
                                              oauth_access_token,
                                              oauth_access_secret, "GET", timeStamp,
                                              nonce, normalizedUrl,
                                              normalizedRequestParameters,
                                              sig)

                ' The Uri text is the start of the returned string; the "?" test decides whether
                ' the first OAuth pair joins with "&" or starts the query.
                Dim queryString As String = u.ToString()

                If queryString.Contains("?") = True Then
                    queryString += "&oauth_consumer_key=" & Broker.OAuth_Consumer_Key
                Else
                    queryString += "?oauth_consumer_key=" & Broker.OAuth_Consumer_Key
                End If

                ' Token and signature are percent-encoded; consumer key, timestamp and nonce are
                ' appended as they are. The result is the base URL with company and type, followed
                ' by oauth_consumer_key, oauth_token, oauth_timestamp, oauth_nonce,
                ' oauth_version=1.0, oauth_signature_method=HMAC-SHA1 and oauth_signature, in that
                ' order.
                queryString += "&oauth_token=" & garleDor.OAuth.OAuthBase.UrlEncode(oauth_access_token) & _
                               "&oauth_timestamp=" & timeStamp & _
                               "&oauth_nonce=" & nonce & _
                               "&oauth_version=1.0" &
                               "&oauth_signature_method=HMAC-SHA1" &
                               "&oauth_signature=" & garleDor.OAuth.OAuthBase.UrlEncode(signature)

                ' The caller receives a complete signed GET URL; nothing is sent from here.
                Return queryString
            End If
        End Function

        ''' <summary>
        '''     Documentation
        ''' </summary>
        ''' <param name="underlyingSymbol"></param>
        ''' <param name="skipAdjusted"></param>
        ''' <param name="chainType"></param>
        ''' <param name="expirationYear"></param>
        ''' <param name="expirationMonth"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ''' <exception cref="ArgumentNullException"></exception>
        ''' <exception cref="ArgumentException"></exception>
        Friend Function GetOptionChains(ByVal underlyingSymbol As String, ByVal skipAdjusted As String,
                                        ByVal chainType As String, ByVal expirationYear As String,
                                        ByVal expirationMonth As String) As String
            ' Signs with the broker's stored token pair through the explicit overload below.
            Return _
                GetOptionChains(
                    Broker.OAuth_Token, Broker.OAuth_Token_Secret, underlyingSymbol, skipAdjusted,
                    chainType, expirationYear, expirationMonth)
        End Function

        ''' <summary>
        '''     Documentation
        ''' </summary>
        ''' <param name="oauth_access_token"></param>
        ''' <param name="oauth_access_secret"></param>
        ''' <param name="underlyingSymbol"></param>
        ''' <param name="skipAdjusted"></param>
        ''' <param name="chainType"></param>
        ''' <param name="expirationYear"></param>
        ''' <param name="expirationMonth"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ''' <exception cref="ArgumentNullException"></exception>
        ''' <exception cref="ArgumentException"></exception>
        Friend Function GetOptionChains(ByVal oauth_access_token As String, ByVal oauth_access_secret As String,
                                        ByVal underlyingSymbol As String, ByVal skipAdjusted As String,
                                        ByVal chainType As String, ByVal expirationYear As String,
                                        ByVal expirationMonth As String) As String

            Dim urlBuilder As String = "https://etws.etrade.com/market/rest/optionchains"

            Dim timeStamp As String = garleDor.OAuth.OAuthBase.GenerateTimeStamp()
            Dim nonce As String = garleDor.OAuth.OAuthBase.GenerateNonce()

            Dim normalizedUrl As String = Nothing
            Dim normalizedRequestParameters As String = Nothing
            Dim sig As String = Nothing
            Dim oauth_callback As String = Nothing
            Dim signature As String

            ' Checks run in the order underlier, skipAdjusted, expirationMonth, expirationYear, so
            ' the first missing value decides which exception the caller sees; nothing is signed
            ' until all of them pass. underlyingSymbol and chainType are appended without
            ' encoding, and chainType is not checked, so an empty one still yields "&chainType=".
            If String.IsNullOrEmpty(underlyingSymbol) Then _
                Throw New ArgumentNullException("underlyingSymbol cannot be empty")
            urlBuilder += "?underlier=" & underlyingSymbol
            urlBuilder += String.Format("&chainType={0}", chainType)

            If String.IsNullOrEmpty(skipAdjusted) Then _
                Throw New ArgumentNullException("skipAdjusted cannot be empty")
            ' Case-insensitive through ToUpper: "true", "True" and "TRUE" all give
            ' "&skipAdjusted=TRUE". Anything else, such as "yes", throws ArgumentException.
            If skipAdjusted.ToUpper Like "TRUE" Then
                urlBuilder += "&skipAdjusted=TRUE"
            ElseIf skipAdjusted.ToUpper Like "FALSE" Then
                urlBuilder += "&skipAdjusted=FALSE"
            Else
                Throw New ArgumentException("chainType must be either TRUE or FALSE")
            End If

            If String.IsNullOrEmpty(expirationMonth) Then _
                Throw New ArgumentNullException("expirationMonth cannot be empty")
            ' The month is appended before the year, giving the query order underlier, chainType,
            ' skipAdjusted, expirationMonth, expirationYear.
            urlBuilder += "&expirationMonth=" & expirationMonth

            If String.IsNullOrEmpty(expirationYear) Then _
                Throw New ArgumentNullException("expirationYear cannot be empty")
            urlBuilder += "&expirationYear=" & expirationYear

            Dim u As New Uri(urlBuilder)
            ' As in ProductLookup, the last three arguments start as Nothing.
            signature = OAuthSilverLight.OAuthBase.GenerateSignature(u,
                                          Broker.OAuth_Consumer_Key, Broker.OAuth_Consumer_Secret, oauth_access_token,
                                          oauth_access_secret, "GET", timeStamp,
                                          nonce, normalizedUrl,
                                          normalizedRequestParameters,
                                          sig)

            Dim queryString As String = u.ToString()

            If queryString.Contains("?") = True Then
                queryString += "&oauth_consumer_key=" & Broker.OAuth_Consumer_Key
            Else
                queryString += "?oauth_consumer_key=" & Broker.OAuth_Consumer_Key
            End If

            ' Same OAuth suffix as ProductLookup and GetOptionExpireDates; a change to its layout
            ' has to be made in all three builders.
            queryString += "&oauth_token=" & garleDor.OAuth.OAuthBase.UrlEncode(oauth_access_token) & _
                           "&oauth_timestamp=" & timeStamp & _
                           "&oauth_nonce=" & nonce & _
                           "&oauth_version=1.0" &
                           "&oauth_signature_method=HMAC-SHA1" &
                           "&oauth_signature=" & garleDor.OAuth.OAuthBase.UrlEncode(signature)

            Return queryString
        End Function

        ''' <summary>
        ''' e must not be Nothing, because the overload below reads its symbol first.
        ''' </summary>
        Friend Function GetOptionExpireDates(ByVal e As Abstracts.OptionChainExpirationDateRequest) As String
            Return _
                GetOptionExpireDates(Broker.OAuth_Token, Broker.OAuth_Token_Secret, e)
        End Function

        Friend Function GetOptionExpireDates(ByVal oauth_access_token As String, ByVal oauth_access_secret As String,
                                             ByVal e As Abstracts.OptionChainExpirationDateRequest) As String

            Dim urlBuilder As String = "https://etws.etrade.com/market/rest/optionexpiredate"

            Dim timeStamp As String = garleDor.OAuth.OAuthBase.GenerateTimeStamp()
            Dim nonce As String = garleDor.OAuth.OAuthBase.GenerateNonce()

            Dim normalizedUrl As String = Nothing
            Dim normalizedRequestParameters As String = Nothing
            Dim sig As String = Nothing
            Dim oauth_callback As String = Nothing
            Dim signature As String

            ' Only the underlier is sent. An empty symbol throws ArgumentNullException before
            ' anything is signed.
            If Not (String.IsNullOrEmpty(e.symbol)) Then
                urlBuilder += "?underlier=" & e.symbol
            Else
                Throw New ArgumentNullException("underlier should not be empty")
            End If

            Dim u As New Uri(urlBuilder)
            ' Unlike the other two lookups, this call passes the broker's verifier in the final
            ' argument position instead of Nothing.
            signature = OAuthSilverLight.OAuthBase.GenerateSignature(u,
                                          Broker.OAuth_Consumer_Key, Broker.OAuth_Consumer_Secret, oauth_access_token,
                                          oauth_access_secret, "GET", timeStamp,
                                          nonce, normalizedUrl,
                                          normalizedRequestParameters,
                                          Broker.OAuth_Verifier)

            Dim queryString As String = u.ToString()

            If queryString.Contains("?") = True Then
                queryString += "&oauth_consumer_key=" & Broker.OAuth_Consumer_Key
            Else
                queryString += "?oauth_consumer_key=" & Broker.OAuth_Consumer_Key
            End If

            queryString += "&oauth_token=" & garleDor.OAuth.OAuthBase.UrlEncode(oauth_access_token) & _
                           "&oauth_timestamp=" & timeStamp & _
                           "&oauth_nonce=" & nonce & _
                           "&oauth_version=1.0" &
                           "&oauth_signature_method=HMAC-SHA1" &
                           "&oauth_signature=" & garleDor.OAuth.OAuthBase.UrlEncode(signature)
            Return queryString
        End Function

        ''' <summary>
        ''' The overload is picked by the static type of the argument: Decimal for prices, Single
        ''' for the reserve fields. Format puts the element name in both tags, so ("limitPrice",
        ''' 12.5D) gives "&lt;limitPrice&gt;12.5&lt;/limitPrice&gt;".
        ''' </summary>
        Private Function PlaceOrder_bd_Generate_p(ByVal element As String, ByVal value As Single) As String
            ' Values arrive narrowed to Single, about seven significant digits, and are formatted
            ' with the current culture. A value of 123456.78 gives "123456.8", while 0 gives an
            ' empty element.
            Return [String].Format("<{1}>{0}</{1}>", If(value = 0, "", value), element)
        End Function

        ''' <summary>
        ''' value.ToString uses the current culture as well, so under a culture whose decimal
        ''' separator is a comma, 12.5 is written as 12,5.
        ''' </summary>
        Private Function PlaceOrder_bd_Generate_p(ByVal element As String, ByVal value As Decimal) As String
            ' Keeps every digit of the value; 0 gives an empty element.
            Return [String].Format("<{1}>{0}</{1}>", If(value = 0, "", value.ToString()), element)
        End Function

#End Region

    End Class
End Namespace
