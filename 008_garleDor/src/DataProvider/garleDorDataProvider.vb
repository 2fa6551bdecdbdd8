' Runs the application's own background and practice-trading work through the broker service
' pipeline, and also fetches chart data and index quotes over HTTP. GetSupportedServicesMapping
' builds the service groups and their rate limits once. For custom keys from those groups,
' RequestCustomService dispatches to the master application's order, news, robot and alert
' processing. Services_DoWork_Thread answers worker requests: balances come from the practice
' account through ProcessBrokerResponse and ProcessXML, and chart requests download a URL and
' parse it. RequestEquityQuotes downloads index quotes at most once every two seconds and renames
' them to the caller's symbols.
Imports System.Collections.Generic
Imports System.Net
Imports HtmlAgilityPack
Imports garleDor.Abstracts
Imports garleDor.Core
Imports garleDor.Data.DataContainers
Imports garleDor.Market
Imports garleDor.Provider
Imports garleDor.Provider.Broker
Imports garleDor.Provider.Security
Imports System.ComponentModel
Imports garleDor.Data.DataContainers.DataPoolManager

Namespace DataProvider

    <Serializable>
    Public NotInheritable Class garleDorDataProvider
        Inherits BrokersInternalBase

        ''' <summary>
        ''' Excluded from serialization, so after deserialization this is Nothing until the Master
        ''' property fetches it again from MasterHolder.
        ''' </summary>
        <NonSerialized>
        Dim _Master As MasterApplication
        ''' <summary>
        ''' Built on the first call to GetSupportedServicesMapping; later calls return this same
        ''' list instance.
        ''' </summary>
        Dim _SupportedServicesMapping As List(Of ProviderServicesMap)

        ''' <summary>
        ''' Starts at MinValue, so the first RequestEquityQuotes call always downloads.
        ''' </summary>
        Dim LastIndexRequest As DateTime = DateTime.MinValue
        ''' <summary>
        ''' Not serialized; RequestEquityQuotes creates a new client if this is Nothing after
        ''' deserialization.
        ''' </summary>
        <NonSerialized>
        Dim w As New WebClient

        ''' <summary>
        ''' Sets the provider's key and logon flags and adds one commission structure each for
        ''' options and stock to the inherited Fees.
        ''' </summary>
        Public Sub New()
            KeyName = "garleDor"
            HiddenOnLogonForm = True
            SkipsFirstAuthorizationProcess = True
            Fees.Add(EnumCommssionBasedAssetClass.Options, New BrokerCommissionStructure(7.99D, 7.99D, 0D, 0D, False))
            Fees.Add(EnumCommssionBasedAssetClass.Stock, New BrokerCommissionStructure(0.75D, 0.75D, 7.99D, 7.99D, True))
        End Sub
        Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
            Get
                Dim i As New Addin.AddinClassInfo
                With i
                    .Title = "garleDor"
                    .UniqueGUID = "0"
                End With
                Return i
            End Get
        End Property

        Public Overrides ReadOnly Property Authentication As AuthenticationInfo
            Get
                ' A new OAuth v2 info object is built on every read; nothing is cached.
                Dim v = New Authentication_OAuthV2 With {.AuthenticationMethod = Provider.Security.AuthenticationInfo.EnumAuthenticationMethod.OAuth}

                Return v
            End Get
        End Property

        Private ReadOnly Property Master As MasterApplication
            Get
                If _Master Is Nothing Then _Master = MasterHolder.GetMaster
                Return _Master
            End Get
        End Property
        ''' <summary>
        ''' XmlString is not read. For AccountBalanceRequest the result is a one-item list holding
        ''' the practice account converted to a balance; every other subtype returns Nothing.
        ''' </summary>
        Friend Overrides Function ProcessXML(e As DataPoolManager.EnumServicesSubTypes, XmlString As String, dr As DataRouter) As Object
            Dim jo As Object = Nothing
            Select Case e
                Case EnumServicesSubTypes.AccountBalanceRequest

                Case Else
                    Return jo
            End Select

            jo = New List(Of AccountBalance)
            jo.Add(Master.Applications.Config.Practice_Account.ConvertToAccountBalance)

            Return jo


        End Function
        Public Overrides Sub Services_DoWork_Thread(sender As Object, e As DoWorkEventArgs)

            Dim dr As DataRouter = e.Argument
            Dim s = dr.ServicePath

            Select Case s
                Case EnumServicesSubTypes.AccountBalanceRequest
                    ' Balances need no download; a fixed tag is handed to ProcessBrokerResponse as
                    ' the response text, and the worker returns at once.
                    ProcessBrokerResponse(e, "<AccountBalanceRequest>", dr, s)
                    Return
            End Select


            ' Cancel is set first, so every path that yields no result (other subtypes, a failed
            ' download, an exception) leaves the work cancelled; only a non-empty result clears it
            ' below.
            e.Cancel = True
            Dim result As String = Nothing
            Dim m As New SylaTro.Communications.ZalbeVia.HttpHelperSync

            Try


                Dim headercollection = New WebHeaderCollection()

                Dim ops As OrderProcessParameters = Nothing
                Select Case s
                    Case EnumServicesSubTypes.ChartsRequest

                        Try

                            ' Set before the URL is built, so the DataRouter returned with the
                            ' chart data carries the CallBack type.
                            dr.DataRouterType = DataRouter.EnumDataRouterType.CallBack
                            ops = GetURLBasedOnSubService(dr)
                            If ops IsNot Nothing Then
                                If ops.URL <> Nothing Then
                                    ' Result blocks this worker thread until the synchronous
                                    ' download finishes.
                                    result = m.GetStringSync(New Uri(ops.URL)).Result
                                End If
                            End If
                        Catch ex As Exception
                            ' Failures are written to a debug file only in debug mode; ops?.URL
                            ' allows for an exception thrown before ops was assigned.
                            If Master.DebugMode Then Master.Applications.IO.WriteDebugFile("Error_100_" & s.ToString, ops?.URL & vbNewLine & vbNewLine & ex.Message & vbNewLine & vbNewLine & ex.ToString)
                        End Try

                End Select


                Try
                    ' In Visual Basic, comparing a string with Nothing treats Nothing as an empty
                    ' string, so an empty response also counts as no result.
                    If result <> Nothing Then
                        e.Cancel = False
                        Select Case dr.ServicePath
                            Case EnumServicesSubTypes.ChartsRequest
                                e.Result = New DataRouter(s, ProcessCommonChartData(s, result, dr), dr.DataRouterType)
                            Case Else
                                ProcessBrokerResponse(e, result, dr, s)
                        End Select

                    End If
                Catch ex As Exception
                    ' A failure while parsing the response cancels the work, even after Cancel was
                    ' cleared above.
                    e.Cancel = True
                End Try


                ops = Nothing
                m.Dispose()
            Catch ex As Exception
            End Try

        End Sub

        ''' <summary>
        ''' The key must be the decimal text of an enum value, as the mapping builds it with
        ''' CInt(...).ToString; non-numeric text makes CInt throw. Every handled key returns True
        ''' with status OK.
        ''' </summary>
        Public Overrides Function RequestCustomService(CustomServiceKey As String) As ProviderDataResponse(Of Boolean)
            Dim _cs As EnumServicesSubTypes = CInt(CustomServiceKey)
            Select Case _cs
                Case EnumServicesSubTypes.Order_Practice_Order_CleanUp
                    Master.Applications.Order.CleanUpStalePracticeOrders()
                Case EnumServicesSubTypes.Order_Practice_Order
                    Master.Applications.ProcessForegroundServices()
                Case EnumServicesSubTypes.AccountPositionsRequest, EnumServicesSubTypes.PortfolioRequest
                    ' The mapping schedules the practice positions under PortfolioRequest.
                    Master.DataManager.UpdatePracticeAccountCollection(EnumServicesSubTypes.AccountPositionsRequest, Nothing)

                Case Else
                    ' Every other key, such as the news, order, robot and alert keys from the
                    ' mapping, goes to ProcessBackGroundService, and its result is passed to
                    ' DataManager.Update.
                    Master.DataManager.Update(Master.Applications.ProcessBackGroundService(_cs))
            End Select

            Return New ProviderDataResponse(Of Boolean)(True, ProviderDataResponseStatus.EnumResponseStatus.OK)
        End Function

        ''' <summary>
        ''' Each ProviderServicesMap added here is a separate group with its own group rate limit.
        ''' The custom detail entries carry the enum value as text, which RequestCustomService
        ''' parses back.
        ''' </summary>
        Public Overrides Function GetSupportedServicesMapping() As List(Of ProviderServicesMap)
            If _SupportedServicesMapping Is Nothing Then

                _SupportedServicesMapping = New List(Of ProviderServicesMap)

                Dim s As New ProviderServicesMap
                With s
                    .Services.Add(New CustomProviderServicesMapDetail(CInt(EnumServicesSubTypes.InstructionsRequest).ToString, 1))
                    ' TimeSpan(1,0,0,0) is one day, so instructions are requested at most once a
                    ' day.
                    .Services.Last.RateLimit = New TimeSpan(1, 0, 0, 0)
                    .Services.Add(New CustomProviderServicesMapDetail(CInt(EnumServicesSubTypes.AccountBalanceRequest).ToString, 1))
                    .Services.Add(New CustomProviderServicesMapDetail(CInt(EnumServicesSubTypes.PortfolioRequest).ToString, 1))
                    .Services.Add(New CustomProviderServicesMapDetail(CInt(EnumServicesSubTypes.TransactionHistoryRequest).ToString, 1))
                    .Services.Add(New CustomProviderServicesMapDetail(CInt(EnumServicesSubTypes.GetSymbolLookupRequest).ToString, 1))
                    ' Symbol lookups are spaced at least 300 ms apart.
                    .Services.Last.RateLimit = TimeSpan.FromMilliseconds(300)


                    .Services.Add(New CustomProviderServicesMapDetail(CInt(EnumServicesSubTypes.Order_Practice_Order_CleanUp).ToString, 1))
                    .Services.Last.RateLimit = New TimeSpan(0, 0, 0, 0)

                    ' The group limit is 1 ms with a 1 ms floor, and the user may edit it.
                    .RateLimit = New TimeSpan(0, 0, 0, 0, 1)
                    .RateLimitMin = New TimeSpan(0, 0, 0, 0, 1)
                    .RateLimitIsEditable = True
                End With
                _SupportedServicesMapping.Add(s)

                ' The news feeds are downloaded here (NewsApplication.ProcessBackGroundService), on
                ' a worker of their own so a slow feed holds up no other service.
                s = New ProviderServicesMap
                s.Services.Add(New CustomProviderServicesMapDetail(CInt(EnumServicesSubTypes.NDR_News_Processing).ToString, 1))
                s.Services.Last.RateLimit = TimeSpan.FromMilliseconds(1000)
                s.RateLimit = TimeSpan.FromMilliseconds(1000)
                _SupportedServicesMapping.Add(s)

                ' The order queue, robots, alerts (Applications.ProcessBackGroundService) and the practice
                ' fills (ProcessForegroundServices) run here, once a second each, on a worker of their own.
                s = New ProviderServicesMap
                For Each service In {EnumServicesSubTypes.NDR_Order_Processing, EnumServicesSubTypes.Order_Practice_Order, EnumServicesSubTypes.NDR_ROBOT_Processing, EnumServicesSubTypes.NDR_Alerts_Processing}
                    s.Services.Add(New CustomProviderServicesMapDetail(CInt(service).ToString, 1))
                    s.Services.Last.RateLimit = TimeSpan.FromMilliseconds(1000)
                Next
                s.RateLimit = TimeSpan.FromMilliseconds(1000)
                _SupportedServicesMapping.Add(s)

                s = New ProviderServicesMap
                With s
                    .Services.Add(New ProviderServicesMapDetail(EnumProviderServices.FinancialApplicationsArchiveX, 1))
                    .Services.Last.RateLimit = New TimeSpan(0, 0, 0, 0)
                    .RateLimit = TimeSpan.FromMilliseconds(1000)
                    .RateLimitMin = TimeSpan.FromMilliseconds(1000)
                    .RateLimitIsEditable = True
                End With
                _SupportedServicesMapping.Add(s)
                s = New ProviderServicesMap
                With s
                    .Services.Add(New ProviderServicesMapDetail(EnumProviderServices.FinancialApplicationsLXX, 3))
                    .Services.Last.RateLimit = New TimeSpan(0, 0, 0, 0)
                    ' This group defaults to 1500 ms between runs but may be lowered to 1000 ms.
                    .RateLimit = TimeSpan.FromMilliseconds(1500)
                    .RateLimitMin = TimeSpan.FromMilliseconds(1000)
                    .RateLimitIsEditable = True
                End With
                _SupportedServicesMapping.Add(s)
                s = New ProviderServicesMap
                With s
                    .Services.Add(New ProviderServicesMapDetail(EnumProviderServices.FinancialApplicationNuke, 3))
                    .Services.Last.RateLimit = New TimeSpan(0, 0, 0, 0)

                    ' This service's run state is set to wait for previous jobs to end.
                    .Services.Last.RunState = ProviderServicesMapDetail.EnumRunState.WaitForPreviousJobsToEnd
                    .RateLimit = TimeSpan.FromMilliseconds(1000)
                    .RateLimitMin = TimeSpan.FromMilliseconds(1000)
                    .RateLimitIsEditable = True
                End With
                _SupportedServicesMapping.Add(s)

            End If


            Return _SupportedServicesMapping

        End Function


        ''' <summary>
        ''' Parses a JSON array of objects with keys "t", "l_fix" and "pcls_fix" into Index_Quote
        ''' items added to ql. Every "//" in the text is removed before parsing, not just a leading
        ''' one. Example: [{"t":".DJI","l_fix":"100","pcls_fix":"99"}] adds one quote with symbol
        ''' ".DJI", last trade 100 and previous close 99. Nothing or empty input adds nothing.
        ''' </summary>
        Shared Sub PopulateQuoteGOOGJSON(ql As List(Of Quote), d As String)
            If d = Nothing Then
                Return
            End If
            Dim t = New System.Web.Script.Serialization.JavaScriptSerializer()
            Dim l = t.Deserialize(d.Replace("//", ""), GetType(Object))
            For Each i In l
                Dim _q As New Quote
                _q.prevClose = i("pcls_fix")
                _q.lastTrade = i("l_fix")
                _q.symbol = i("t")
                _q.type = Quote.Enumtype.Index_Quote
                ql.Add(_q)
            Next


        End Sub


        ''' <summary>
        ''' Scans every span in the HTML for markers chosen by the quote's symbol; DJI is tested
        ''' before SPX and COMP, so the first matching case wins. A symbol matching none of them
        ''' leaves the quote unchanged.
        ''' </summary>
        Public Shared Sub PopulateQuote3(q As Quote, d As String)
            Dim l = New HtmlDocument
            l.LoadHtml(d)


            Dim _l As HtmlNode = Nothing
            Dim _p As HtmlNode = Nothing

            Dim nd = l.DocumentNode.SelectNodes("//span")
            ' HtmlAgilityPack's SelectNodes returns Nothing, not an empty collection, when no node
            ' matches.
            If nd Is Nothing Then Return
            Select Case True
                Case q.symbol.Contains("DJI")
                    _l = nd.Where(Function(p) p IsNot Nothing AndAlso p.OuterHtml.Contains("^DJI.0.3")).FirstOrDefault
                    _p = nd.Where(Function(p) p IsNot Nothing AndAlso p.OuterHtml.Contains("^DJI.0.5.0")).FirstOrDefault

                Case q.symbol.Contains("SPX")
                    _l = nd.Where(Function(p) p IsNot Nothing AndAlso p.OuterHtml.Contains("^GSPC.0.3")).FirstOrDefault
                    _p = nd.Where(Function(p) p IsNot Nothing AndAlso p.OuterHtml.Contains("^GSPC.0.5.0")).FirstOrDefault
                Case q.symbol.Contains("COMP")
                    _l = nd.Where(Function(p) p IsNot Nothing AndAlso p.OuterHtml.Contains("^IXIC.0.3")).FirstOrDefault
                    _p = nd.Where(Function(p) p IsNot Nothing AndAlso p.OuterHtml.Contains("^IXIC.0.5.0")).FirstOrDefault

            End Select

            ' Both spans are needed; if either is missing, neither price is changed.
            If _l IsNot Nothing AndAlso _p IsNot Nothing Then
                q.lastTrade = _l.InnerText
                Dim _ch As Decimal
                If _p.InnerText.Contains("(") Then
                    ' The change is the text before "(": "+12.50 (0.10%)" gives 12.50. With a last
                    ' trade of 100 the previous close becomes 100 - 12.50 = 87.50.
                    _ch = _p.InnerText.Split("(")(0)
                Else
                    _ch = _p.InnerText
                End If

                q.prevClose = q.lastTrade - _ch
            End If

            _l = Nothing
            _p = Nothing
            l = Nothing
        End Sub

        Public Overrides Function RequestEquityQuotes(l As IEnumerable(Of Quote)) As ProviderDataResponse(Of IEnumerable(Of Quote))
            Dim q As New List(Of Quote)
            ' Calls within two seconds of the last download skip it and return an empty list,
            ' still with status OK.
            If LastIndexRequest.AddSeconds(2) < Now Then
                Dim r As New ProviderDataResponse(Of IEnumerable(Of Quote))(New List(Of Quote), ProviderDataResponseStatus.EnumResponseStatus.OK)

                Dim b As Quote

                Dim m As String = Nothing
                Dim u = "http://finance.google.com/finance/info?client=ig&q=.ixic,.dji,.INX"
                Try
                    If w Is Nothing Then w = New WebClient
                    ' Download errors are ignored; m stays Nothing, so the parse below adds no
                    ' quotes.
                    m = w.DownloadString(u)
                Catch ex As Exception
                End Try
                Try
                    PopulateQuoteGOOGJSON(q, m)


                    For Each b In q

                        ' Feed symbols are replaced by the first caller quote containing the
                        ' matching code, for example ".IXIC" by a symbol containing "COMP". If the
                        ' caller has no such quote, the symbol becomes Nothing.
                        Select Case b.symbol
                            Case ".IXIC"
                                b.symbol = l.Where(Function(s) s.symbol.Contains("COMP")).FirstOrDefault?.symbol
                            Case ".DJI"

                                b.symbol = l.Where(Function(s) s.symbol.Contains("DJI")).FirstOrDefault?.symbol

                            Case ".INX"
                                b.symbol = l.Where(Function(s) s.symbol.Contains("SPX")).FirstOrDefault?.symbol

                        End Select
                    Next
                Catch ex As Exception
                End Try

                m = Nothing
                b = Nothing
                ' Updated even when the download failed, so a retry also waits two seconds.
                LastIndexRequest = Now
            End If


            ' The returned list holds new Quote objects, not the caller's; the caller's quotes
            ' supply only their symbols.
            Return New ProviderDataResponse(Of IEnumerable(Of Quote))(q, ProviderDataResponseStatus.EnumResponseStatus.OK)

        End Function
    End Class


End Namespace
