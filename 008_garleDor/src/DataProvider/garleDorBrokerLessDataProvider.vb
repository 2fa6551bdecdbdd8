Imports System.ComponentModel
Imports System.Xml
Imports garleDor.Data.DataContainers
Imports garleDor.Tools
Imports garleDor.Tools.IEEnumerableHelper
Imports SylaTro.Communications
Imports garleDor.Provider
Imports garleDor.Xml
Imports garleDor.OAuth.OAuthBase
Imports garleDor.Interface
Imports garleDor.Abstracts
Imports garleDor.Market
Imports System.Net

Namespace DataProvider

    <Serializable> _
    Public NotInheritable Class garleDorBrokerLessDataProvider : Inherits BrokersInternalBase


        Private Const HOST As String = "_"

        Private _SupportedServicesMapping As List(Of ProviderServicesMap)

        Public Sub New()
            MyBase.New()
            Me.RequiresSecureOAuthAccessTokenURL = False
            Me.SupportsDowSPNasdaqQuoteRequest = False

            Me.SupportsOrderRouting = False
            Me.SupportsOptionsAdvancedOrders = False
            Me.SupportsEquityOptions = False
            ' The token step is skipped, which matches Authentication reporting method None.
            ByPassGetTokenProcess = True
            KeyName = "garleDorb"
            RequiresRefreshInterval = True
            ' Quotes are refreshed every four minutes.
            RefreshInterval = New TimeSpan(0, 4, 0)


            Dim bcs As BrokerCommissionStructure
            bcs = New BrokerCommissionStructure(3.49D, 3.49D, 0, 0, False)
            Fees.Add(Broker.EnumCommssionBasedAssetClass.Equity, bcs)
            bcs = New BrokerCommissionStructure(0.35D, 0.35D, 0, 0, True)
            Fees.Add(Broker.EnumCommssionBasedAssetClass.Option, bcs)

            ' Index symbols carry a "$" prefix here; the quote request strips it before building
            ' the URL.
            QuoteDJI = "$DJI"
            QuoteNASD = "$COMPX"
            QuoteSPX = "$SPX"

            'INDU = $DJI , SPX=$SPX , NDX=$COMPX
            SupportsDowSPNasdaqQuoteRequest = False
        End Sub

        ''' <summary>
        ''' Process any XML that contains an error formated for the broker
        ''' </summary>
        ''' <param name="e"></param>
        ''' <param name="Message"></param>
        ''' <param name="dr"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overrides Function ProcessXMLError(ByVal e As DataPoolManager.EnumServicesSubTypes, ByVal Message As String, ByVal dr As DataRouter) As Object
            ' The error message travels in a new router that keeps OriginalRequestObject, so the
            ' error result still refers to the request that caused it.
            Dim NewDataRouter As New DataRouter(dr.ServicePath, Message, dr.DataRouterType, True)
            NewDataRouter.OriginalRequestObject = dr.OriginalRequestObject
            Return NewDataRouter
        End Function

        ''' <summary>
        ''' try to obtain the specific attibute related to the specified information within
        ''' the specified XELement
        ''' </summary>
        ''' <param name="ThisXElement">ThisXElement in the XML stream by the XMLService calling it</param>
        ''' <param name="AttributeName">AttributeName within the specific owner XElement</param>
        ''' <param name="DefaultValue">DefaultValue in case there is a problem in obtaining the specified value</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Overloads Function GetSafeAttributeValue(ByVal ThisXElement As XElement, ByVal AttributeName As String, ByVal DefaultValue As String) As String
            Return If(ThisXElement.Attribute(AttributeName) Is Nothing, DefaultValue, ThisXElement.Attribute(AttributeName).Value)
        End Function
        ''' <summary>
        ''' s try to obtain the specific information related to the specified information within 
        ''' the specified XELement. If the element specified do not exists in the xml string it will
        ''' return teh default value
        ''' </summary>
        ''' <param name="ThisXElement">XElement con in the XML stream by the XMLService calling it</param>
        ''' <param name="ElementName">ElementName within the specific owner XElement</param>
        ''' <param name="DefaultValue">DefaultValue in case there is a problem in obtaining the specified value</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Overloads Function GetSafeElementValue(ByVal ThisXElement As XElement, ByVal ElementName As String, ByVal DefaultValue As String) As String
            Return If(ThisXElement.Element(ElementName) Is Nothing, DefaultValue, ThisXElement.Element(ElementName).Value)
        End Function


        Private Overloads Function GetSafeElementValue(ByVal ThisXElement As XElement, ByVal ElementName As String, ByVal DefaultValue As String, ByVal IsNotEmptyString As Boolean) As String
            Dim val As String = GetSafeElementValue(ThisXElement, ElementName, DefaultValue)
            ' An element that is present but empty returns DefaultValue, the same as a missing
            ' one.
            Return If(val = "", DefaultValue, val)
        End Function
        Private Overloads Function GetSafeElementValue(ByVal ThisXElement As XElement, ByVal ElementName As String, ByVal DefaultValue As String, ByVal IsNotEmptyString As Boolean, checkisvalidnumber As Boolean) As String
            Dim val As String = GetSafeElementValue(ThisXElement, ElementName, DefaultValue)
            ' Empty values fall back to DefaultValue before the numeric check. With
            ' checkisvalidnumber set, anything IsNumeric rejects also returns DefaultValue.
            If val = "" Then val = DefaultValue
            'return the number if can be converted , default value if cannot
            If checkisvalidnumber Then
                If IsNumeric(val) Then Return val Else Return DefaultValue
            End If
            Return val
        End Function
        ''' <summary>
        ''' Process all data responses from the broker in XML format and return the appropiate 
        ''' class or enumerable class according to the specific service
        ''' </summary>
        ''' <param name="e"></param>
        ''' <param name="XmlString"></param>
        ''' <param name="dr"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overrides Function ProcessXML(ByVal e As DataPoolManager.EnumServicesSubTypes, ByVal XmlString As String, ByVal dr As DataRouter) As Object
            ' Chart replies are read by the providers' common chart code.
            If e = DataPoolManager.EnumServicesSubTypes.ChartsRequest Then Return ProcessCommonChartData(e, XmlString, dr)
            ' Any reply without a "<" is taken to be CSV and rebuilt as the same XML shape, so
            ' ProcessXML2 handles both forms.
            If Not XmlString.Contains("<") Then XmlString = keyXMLAll(XmlString)

            Return ProcessXML2(e, XmlString, dr)

        End Function
        ''' <summary>
        ''' Transform CSV data into xml so all Data Provider process services response can handle it
        ''' </summary>
        ''' <param name="CSV"></param>
        ''' <returns></returns>
        Private Function keyXMLAll(CSV As String) As String

            Dim _dom = New XmlDocument()
            Dim header As XmlNode = _dom.AppendChild(_dom.CreateElement("Root"))
            Dim results As XmlNode = header.AppendChild(_dom.CreateElement("results"))

            ' Only line feeds split lines, so a carriage return from CRLF line endings stays at
            ' the end of the last field on each line.
            Dim listOfLines = CSV.Split(New Char() {vbLf}).ToList()

            For Each line In listOfLines
                Dim listOfValues = line.Replace(", ", "@-@").Split(","c).ToList()
                ' Lines with fewer than two fields, such as the empty piece after a final line
                ' feed, add no Quote.
                If listOfValues.Count > 1 Then
                    Dim quote = results.AppendChild(_dom.CreateElement("Quote"))

                    Dim headername As String = Nothing
                    ' Column position decides the element name, so this order must stay in step
                    ' with the field list in the request URL. Columns past index 15 keep the last
                    ' name assigned, so each extra column becomes another Change element.
                    For i = 0 To listOfValues.Count - 1
                        Select Case i
                            Case 0
                                headername = "Symbol"
                            Case 1
                                headername = "Name"
                            Case 2
                                headername = "LastTradePriceOnly"
                            Case 3
                                headername = "Bid"
                            Case 4
                                headername = "Ask"
                            Case 5
                                headername = "Open"
                            Case 6
                                headername = "DaysHigh"
                            Case 7
                                headername = "DaysLow"
                            Case 8
                                headername = "PreviousClose"
                            Case 9
                                headername = "YearLow"
                            Case 10
                                headername = "YearHigh"
                            Case 11
                                headername = "BidSize"
                            Case 12
                                headername = "AskSize"
                            Case 13
                                headername = "Volume"
                            Case 14
                                headername = "LastTradeDate"
                            Case 15
                                headername = "Change"
                        End Select
                        Dim garleDorKey = _dom.CreateElement(headername)
                        garleDorKey.InnerText = listOfValues(i).Replace("""", "").Replace("@-@", ", ")
                        quote.AppendChild(garleDorKey)
                    Next

                    results.AppendChild(quote)
                End If
            Next

            Return _dom.OuterXml

        End Function
        ''' <summary>
        ''' Process any data response acording to the specific request DataRouter information object
        ''' </summary>
        ''' <param name="e"></param>
        ''' <param name="XmlString"></param>
        ''' <param name="dr"></param>
        ''' <returns>depending on the service an xml node , a class , a class list , etc...</returns>
        ''' <remarks></remarks>
        Friend Function ProcessXML2(ByVal e As DataPoolManager.EnumServicesSubTypes, ByVal XmlString As String, ByVal dr As DataRouter) As Object

            Dim xdoc As XDocument
            Dim settings As New XmlReaderSettings With {.IgnoreWhitespace = True}
            xdoc = XDocument.Load(XmlReader.Create(New IO.StringReader(XmlString), settings))
            XmlString = Nothing

            Dim ThisNewData As Object = Nothing
            Dim rootElementName As String = e.ToString + "Response"

            Select Case e
                Case DataPoolManager.EnumServicesSubTypes.Quote, DataPoolManager.EnumServicesSubTypes.Quote_Pending_Approval
                    ThisNewData = New List(Of Quote)
                    ' The first node is the Root element built by keyXMLAll, and its results child
                    ' holds one Quote element per CSV line.
                    Dim results = CType(xdoc.FirstNode, XElement).Element("results")
                    Dim instance As Quote
                    Dim value As Decimal = Nothing

                    For Each child In results.Elements()
                        ' Any exception while building one quote drops only that quote; the rest
                        ' of the reply is still processed.
                        Try
                            ' IsDataReady stays False until every field below has been filled.
                            instance = New Quote With {.IsDataReady = False}
                            With instance
                                .symbol = GetSafeElementValue(child, "Symbol", "")
                                .symbolDesc = GetSafeElementValue(child, "Name", "")
                                .companyName = GetSafeElementValue(child, "Name", "")
                                ' The default 0 is passed as the string "0". Numeric fields that
                                ' are missing, empty or non-numeric (for example "N/A") parse as 0
                                ' instead of throwing.
                                .lastTrade = Convert.ToDecimal(GetSafeElementValue(child, "LastTradePriceOnly", 0, True, True))
                                ' Volume is parsed as Decimal first and then rounded to UInt64. A
                                ' negative value throws OverflowException, and the catch below
                                ' drops the whole quote.
                                .totalVolume = Convert.ToUInt64(Convert.ToDecimal(GetSafeElementValue(child, "Volume", 0, True, True)))
                                .high = Convert.ToDecimal(GetSafeElementValue(child, "DaysHigh", 0, True, True))
                                .low = Convert.ToDecimal(GetSafeElementValue(child, "DaysLow", 0, True, True))
                                .prevClose = Convert.ToDecimal(GetSafeElementValue(child, "PreviousClose", 0, True, True))
                                ' Bid and ask are made up from the last trade rather than read
                                ' from the reply, e.g. last 100.00 gives bid 99.99 and ask 100.01,
                                ' each with size 1000. The Bid, Ask, BidSize and AskSize columns
                                ' are ignored.
                                .bid = .lastTrade - 0.01
                                .ask = .lastTrade + 0.01
                                .askSize = 1000
                                .bidSize = 1000

                                .open = Convert.ToDecimal(GetSafeElementValue(child, "Open", 0, True, True))
                                .low52 = Convert.ToDecimal(GetSafeElementValue(child, "YearLow", 0, True, True))
                                .high52 = Convert.ToDecimal(GetSafeElementValue(child, "YearHigh", 0, True, True))
                                .ConvertFromOptionSymbology()
                                .ApplyFinalSettings()
                                .IsDataReady = True
                            End With


                            instance.SetFromSymbol(instance.symbol)
                            ' A VB string compared with Nothing is also equal to "", so quotes
                            ' with an empty symbol are left out of the result.
                            If instance.symbol <> Nothing Then ThisNewData.Add(instance)
                        Catch ex As Exception

                        End Try


                    Next


                    ' Quote requests always return a list, possibly empty. Other service types
                    ' return Nothing.
                    Return ThisNewData

            End Select
            Return ThisNewData
        End Function
        ''' <summary>
        ''' The garleDorBroker Root data Node for services is call garleDorResponse
        ''' </summary>
        ''' <param name="XmlString"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Overloads Function SanitizeXMLContents(ByVal XmlString As String) As String
            ' Renaming "xmlns" turns namespace declarations into plain attributes, so elements can
            ' be looked up by local name without a namespace.
            Return XmlString.Replace("xmlns", "XXXXX_xmlns")
        End Function

        ''' <summary>
        ''' The values are milliseconds between requests: 200 for order services and 1000 for
        ''' everything else.
        ''' </summary>
        Protected Overrides Function MinRequestTime(t As DataProviderBaseExtension.EnumServicesTypes) As Integer

            Select Case t
                Case DataProviderBaseExtension.EnumServicesTypes.OrderServices
                    Return 200
                Case DataProviderBaseExtension.EnumServicesTypes.MarketDataServices, DataProviderBaseExtension.EnumServicesTypes.AccountServices
                    Return 1000
                Case Else
                    Return 1000
            End Select
        End Function
        Private Function GetProperChart_YahooSymbol(thisquote As Quote) As String
            Dim thissymbol As String
            ' Any exception, such as a null symbol, returns the placeholder "ERRORSYMBOL" instead
            ' of throwing.
            Try
                Select Case thisquote.type
                    Case Abstracts.Quote.Enumtype.Index
                        ' Index symbols get a leading "$" if it is missing, e.g. "SPX" becomes
                        ' "$SPX".
                        thissymbol = If(thisquote.symbol.StartsWith("$"), thisquote.symbol, "$" & thisquote.symbol)
                        If thissymbol = "$COMPX" OrElse thissymbol = "$COMP" Then
                            thissymbol = "$" & QuoteNASD
                        End If

                    Case Else
                        thissymbol = thisquote.symbol
                End Select
            Catch ex As Exception
                thissymbol = "ERRORSYMBOL"
            End Try

            Return thissymbol
        End Function
        Private Function EncodeURIComponent(str As String) As String
            Return (UrlEncode(str))
        End Function

        Public Overrides Function GetURLBasedOnSubService(ByVal dr As DataRouter) As OrderProcessParameters


            Dim useNews As Boolean = False
            Dim URL As String = Nothing


            Dim opp As New OrderProcessParameters

            Select Case dr.ServicePath
                Case DataPoolManager.EnumServicesSubTypes.Quote, DataPoolManager.EnumServicesSubTypes.Quote_Pending_Approval

                    ' dr.Data must hold a List(Of Quote); otherwise the cast throws.
                    Dim quotes = CType(dr.Data, List(Of Quote))
                    Dim sq = (From q In quotes Select q.symbol).ToList()
                    Dim query As String = String.Format("select * from yahoo.finance.quotes where symbol in ({0})", String.Join(",", sq.Distinct().Select(Function(q) "'" & q & "'").ToArray()).Replace("$", ""))
                    ' Symbols are de-duplicated, joined with "+" and stripped of "$", e.g.
                    ' {"$DJI","MSFT","MSFT"} becomes "DJI+MSFT". This value replaces the query
                    ' built on the line above.
                    query = String.Join("+", sq.Distinct().Select(Function(q) q).ToArray()).Replace("$", "")

                    URL = "http://download.finance.yahoo.com/d/quotes.csv?f=aa2bb2b3b4cc1c3c4c6c8dd1d2ee1e7e8e9ghjkg1g3g4g5g6ii5j1j3j4j5j6k1k2k4k5ll1l2l3mm2m3m4m5m6m7m8nn4opp1p2p5p6qrr1r2r5r6r7ss1s7t1t7t8vv1v7ww1w4xy&s={0}"
                    URL = "http://download.finance.yahoo.com/d/quotes.csv?f=snl1baohgpjkb6a5vd1c1&s={0}"
                    'For this i need to create my own object
                    URL = String.Format(URL, query)
                    sq = Nothing

                Case DataPoolManager.EnumServicesSubTypes.NewsRequest, DataPoolManager.EnumServicesSubTypes.NewsStoryRequest, DataPoolManager.EnumServicesSubTypes.ChartsRequest
                    ' News and chart requests use the base provider's URL building unchanged.
                    Return MyBase.GetURLBasedOnSubService(dr)
            End Select

            Dim ob As New OrderProcessParameters
            ' Services other than quotes and news return parameters with no URL, and the caller
            ' then sends no request.
            If URL <> Nothing Then
                ' Building a Uri escapes the URL and throws UriFormatException if it is malformed.
                Dim thisUri As New Uri(URL)
                ob.URL = thisUri.AbsoluteUri
                ob.Method = "GET"
            End If
            Return ob
        End Function


        ''' <summary>
        ''' In this sub handled for all service calls to the broker
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Overrides Sub Services_DoWork_Thread(sender As Object, e As DoWorkEventArgs)

            Dim dr = CType(e.Argument, DataRouter)

            Dim service As DataPoolManager.EnumServicesSubTypes = dr.ServicePath

            ' The task starts out cancelled. Only a non-empty reply clears this, so any failure, a
            ' missing URL or a service with no branch below ends cancelled.
            e.Cancel = True

            Dim xmlReply As String = Nothing


            Dim HttpSy As New ZalbeVia.HttpHelperSync
            Try
                Dim headers As New WebHeaderCollection

                Dim OB As OrderProcessParameters = Nothing

                Select Case service
                    Case DataPoolManager.EnumServicesSubTypes.Quote, DataPoolManager.EnumServicesSubTypes.Quote_Pending_Approval, DataPoolManager.EnumServicesSubTypes.ChartsRequest

                        Try
                            ' The router type is set to CallBack before the URL is built from it.
                            dr.DataRouterType = DataRouter.EnumDataRouterType.CallBack
                            OB = GetURLBasedOnSubService(dr)
                            If OB IsNot Nothing AndAlso OB.URL <> Nothing Then

                                ' A null result leaves xmlReply as Nothing, and the task ends
                                ' cancelled.
                                Dim xml As ZalbeVia.DataCompletedEventArgs = HttpSy.GetStringSyncUsingRequest(New Uri(OB.URL), Nothing, OB.Headers)
                                If xml IsNot Nothing Then xmlReply = xml.Result
                            End If
                        Catch ex As Exception

                        End Try


                    ' Option chain, expiry date and token refresh requests send nothing here, so
                    ' e.Cancel stays True for them.
                    Case DataPoolManager.EnumServicesSubTypes.OptionChainRequest, DataPoolManager.EnumServicesSubTypes.OptionExpiredatesRequest
                    Case DataPoolManager.EnumServicesSubTypes.Token_Refresh

                End Select

                HttpSy.Dispose()

                Try
                    'If there is no error in the processing the response should be call the Provider Signal to process the 
                    'the dataresponse
                    If xmlReply <> Nothing Then e.Cancel = False : ProcessBrokerResponse(e, xmlReply, dr, service)
                Catch ex As Exception

                End Try


            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        '''  Not sure if needed to be implemented
        ''' </summary>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Overrides Function DataResponseIsValid(e As String) As Boolean
            ' This is False for both Nothing and an empty string.
            Return e <> Nothing
        End Function


        ''' <summary>
        '''  Not sure if needed to be implemented
        ''' </summary>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Overrides Function DataResponseContainErrors(ByVal e As String) As Boolean
            Return MyBase.DataResponseContainErrors(e)
        End Function

        ''' <summary>
        ''' GetAppropriateReturnClass the base return data class according to the service.,
        ''' it always assume that the returning object from the latest step is the class so it 
        ''' can return the base data class that what to be filled with the information
        ''' return nothing if is not a valida class for any reason
        ''' </summary>
        ''' <param name="n"></param>
        ''' <param name="ServicePath"></param>
        ''' <param name="rt"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Overloads Function GetAppropriateReturnClass(ByVal n As XElement, ByVal ServicePath As DataPoolManager.EnumServicesSubTypes, ByVal rt As BaseAbstract) As BaseAbstract

            ' Load failures, including rt not being a SuperSubBaseAbstract, are swallowed, and rt
            ' is returned as it is.
            Try
                CType(rt, SuperSubBaseAbstract).LoadChildren(n)
            Catch ex As Exception

            End Try
            Return rt
        End Function

        ''' <summary>
        '''  This method should try to assumed that if the asssumed base representing data type if the upper 
        ''' abstract class load the information based on the specified node and then load the childen in case 
        ''' is applicable, similar to GetAppropriateReturnClass
        ''' </summary>
        ''' <param name="n"></param>
        ''' <param name="ServicePath"></param>
        ''' <param name="rt"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Overloads Function SubClassesFromGetAppropriateReturnClass(ByVal n As XElement, ByVal ServicePath As DataPoolManager.EnumServicesSubTypes, ByVal rt As BaseAbstract) As Object

            Select Case ServicePath

                Case DataPoolManager.EnumServicesSubTypes.OptionExpiredatesRequest

                    Dim rt2 = CType(GetAppropriateReturnClass(n, ServicePath, New OptionChainExpirationDate), OptionChainExpirationDate)
                    Try
                        ' If rt is not an OptionChainExpirationDateRequest, the cast fails and rt2
                        ' is returned without symbol, IsTempData or DataOwnerKey.
                        Dim request As OptionChainExpirationDateRequest = CType(rt, OptionChainExpirationDateRequest)
                        rt2.symbol = request.symbol
                        rt2.IsTempData = request.IsTempData
                        rt2.DataOwnerKey = request.DataOwnerKey
                        request = Nothing
                    Catch ex As Exception

                    End Try

                    Return rt2

                Case DataPoolManager.EnumServicesSubTypes.ProductLookupRequest
                    Return GetAppropriateReturnClass(n, ServicePath, New ProductLookUp)

                Case DataPoolManager.EnumServicesSubTypes.AccountBalanceRequest
                    Return GetAppropriateReturnClass(n, ServicePath, New AccountBalance)

                Case DataPoolManager.EnumServicesSubTypes.AccountList
                    Return GetAppropriateReturnClass(n, ServicePath, New Account)

                Case DataPoolManager.EnumServicesSubTypes.AccountPositionsRequest
                    Dim ap As AccountPosition = CType(GetAppropriateReturnClass(n, ServicePath, New AccountPosition), AccountPosition)
                    Try
                        CType(ap, SuperSubBaseAbstract).LoadChildren(n.Element("productId"))
                    Catch ex As Exception

                    End Try


                    Return ap

                Case DataPoolManager.EnumServicesSubTypes.Quote, DataPoolManager.EnumServicesSubTypes.Quote_Pending_Approval

                    Dim a As New Quote
                    Try
                        ' Detection is a text match on the serialized element. A quote marked for
                        ' removal skips the "all" data but still loads product and dateTime.
                        a.MarkedForRemoval = n.ToString.Contains("<errorMessage>Invalid Symbol</errorMessage>")
                        With a
                            If Not .MarkedForRemoval Then CType(a, SuperSubBaseAbstract).LoadChildren(n.Element("all"))
                            CType(a, SuperSubBaseAbstract).LoadChildren(n.Element("product"))
                            .Load(n.Element("dateTime"))
                        End With
                    Catch ex As Exception

                    End Try

                    Return a

                Case Else : Return Nothing
            End Select

        End Function

        ''' <summary>
        ''' If the Provider can perform custom service build it need to attend the user controls services
        ''' requests
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetSupportedServicesMapping() As List(Of ProviderServicesMap)

            ' The mapping is built once and cached. Later calls return the same list, so the base
            ' mapping gets this entry appended only once per instance.
            If _SupportedServicesMapping Is Nothing Then
                _SupportedServicesMapping = MyBase.GetSupportedServicesMapping()

                Dim thisnew = New ProviderServicesMap
                With thisnew
                    .Services.Add(New ProviderServicesMapDetail(garleDor.Provider.ProviderBase.EnumProviderServices.Quote, 25))
                    ' MinRequestTime returns milliseconds, so 1000 gives a one-second limit both
                    ' for the quote service and for the map.
                    .Services.Last().RateLimit = New TimeSpan(0, 0, 0, 0, MinRequestTime(DataProviderBaseExtension.EnumServicesTypes.MarketDataServices))
                    .RateLimit = New TimeSpan(0, 0, 0, 0, MinRequestTime(DataProviderBaseExtension.EnumServicesTypes.MarketDataServices))
                    ' The one-millisecond minimum is the floor for user edits, since the rate
                    ' limit is editable.
                    .RateLimitMin = New TimeSpan(0, 0, 0, 0, 1)
                    .RateLimitIsEditable = True
                End With

                _SupportedServicesMapping.Add(thisnew)
            End If

            Return _SupportedServicesMapping
        End Function
        Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
            Get
                Dim newinfo As New Addin.AddinClassInfo()
                With newinfo
                    .Title = "garleDor Practice 101 (Broker-less)"
                    .UniqueGUID = CStr(7)
                End With
                Return newinfo
            End Get
        End Property


        Public Overrides ReadOnly Property Authentication As Provider.Security.AuthenticationInfo
            Get
                Dim e = New Provider.Security.Authentication_OAuthV2
                e.AuthenticationMethod = Provider.Security.AuthenticationInfo.EnumAuthenticationMethod.None
                Return e

            End Get
        End Property
    End Class


    <Serializable> _
    Public NotInheritable Class QuestradeDataOptionChain : Inherits OptionChain

        ''' <summary>
        ''' the option call id
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property callSymbolId As Integer
        ''' <summary>
        ''' the option put id
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property putSymbolId As Integer

    End Class

End Namespace
