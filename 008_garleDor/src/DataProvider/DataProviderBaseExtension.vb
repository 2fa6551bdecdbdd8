' Base class for broker data providers. It turns raw broker response text into DataRouter results
' for BackgroundWorker runs, and it builds request URLs and order payloads that subclasses
' customize. ProcessBrokerResponse screens the text with DataResponseIsValid and
' DataResponseContainErrors, then routes it to ProcessXML or ProcessXMLError and stores the new
' router on e.Result. RunWorkerCompleted later forwards that result to the master application's
' data manager. The master and the host string are fetched lazily and cached in fields. Chart text
' from history requests is parsed into a HistoricalDataPointChain by ProcessCommonChartData.
Imports System.ComponentModel
Imports garleDor.Core
Imports garleDor.Data
Imports garleDor.Data.DataContainers
Imports garleDor.Data.DataContainers.DataPoolManager
Imports garleDor.Data.DataContainers.DataRouter
Imports garleDor.Market
Imports garleDor.Abstracts
Imports garleDor.Core.UIApplication
Imports garleDor.Data.OHLC

Namespace DataProvider
<Serializable()>
Public MustInherit Class DataProviderBaseExtension
    Inherits garleDor.Provider.Broker
    Property Token_Type As String
    Overrides Property Refresh_Token As String
    ''' <summary>
    ''' Returns False here, so AppendBrokerXMLResponseData writes nothing. GetBrokerXMLResponseData
    ''' then finds "BrokerData" only if something else has set that key.
    ''' </summary>
    Friend Function CanAppendBrokerXMLResponseData(ServicePath As EnumServicesSubTypes) As Boolean
        Return False
    End Function
    Friend Sub AppendBrokerXMLResponseData(ServicePath As EnumServicesSubTypes, xmlString As String, d As Data.DataContainers.DataRouter)
        If CanAppendBrokerXMLResponseData(ServicePath) Then
            d.AdditionalParameters("BrokerData") = xmlString
        End If
    End Sub
    ''' <summary>
    ''' Returns the raw response stored under "BrokerData", or Nothing when the key is absent.
    ''' </summary>
    Friend Function GetBrokerXMLResponseData(d As Data.DataContainers.DataRouter) As String
        If d.AdditionalParameters.ContainsKey("BrokerData") Then
            Return d.AdditionalParameters("BrokerData")
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Text passes only if it is non-empty, contains "&lt;" or "{", and DataResponseContainErrors
    ''' reports no errors. Otherwise the result router is flagged as an error, and its payload is
    ''' the router that ProcessXMLError builds, which carries the original request object.
    ''' </summary>
    Friend Sub ProcessBrokerResponse(e As DoWorkEventArgs, xmlString As String, dr As garleDor.Data.DataContainers.DataRouter, SubServiceType As EnumServicesSubTypes)
        If DataResponseIsValid(xmlString) AndAlso Not DataResponseContainErrors(xmlString) Then
            e.Result = New garleDor.Data.DataContainers.DataRouter(SubServiceType, ProcessXML(SubServiceType, xmlString, dr), dr.DataRouterType)
        Else
            e.Result = New garleDor.Data.DataContainers.DataRouter(SubServiceType, ProcessXMLError(SubServiceType, xmlString, dr), dr.DataRouterType, True)
        End If
        ' Keyed by the incoming router's ServicePath, not by SubServiceType.
        AppendBrokerXMLResponseData(dr.ServicePath, xmlString, e.Result)
    End Sub
    ''' <summary>
    ''' Rebuilds the tree recursively using local names only. Leaf elements keep their text value,
    ''' but attributes are not copied into the new elements.
    ''' </summary>
    Function RemoveNameSpace(ByVal e As XElement) As XElement
        Dim X As XName = e.Name.LocalName
        Dim y = If(e.HasElements, e.Elements.Select(Function(A) RemoveNameSpace(A)), e.Value)
        Return New XElement(X, y)
    End Function
    Friend Overridable Function ProcessXMLError(e As EnumServicesSubTypes, Message As String, dr As DataRouter) As Object
        ProcessXMLError = New DataRouter(dr.ServicePath, Message, dr.DataRouterType, True) With {.OriginalRequestObject = dr.OriginalRequestObject}
    End Function
    Friend Overridable Function ProcessXML(e As EnumServicesSubTypes, XmlString As String, dr As DataRouter) As Object
        Return Nothing
    End Function
    Overridable Function DataResponseIsValid(e As String) As Boolean
        ' In Visual Basic, comparing a string to Nothing is also true for an empty string, so both
        ' count as invalid. For example, "{}" passes, while "OK" fails because it has neither
        ' bracket.
        Return Not e = Nothing AndAlso (e.Contains("<") OrElse e.Contains("{"))
    End Function
    Overridable Function DataResponseContainErrors(e As String) As Boolean
        Return False
    End Function
    Function RequiresNDR_BackgroundProcessing(e As EnumServicesSubTypes) As Boolean
        ' True for service subtypes 900 through 950 inclusive.
        Return e > 899 And e < 951
    End Function
    Public Overridable Function SupportTools(e As EnumTools) As Boolean
        Return True
    End Function
    Enum EnumServicesTypes
        SystemNotifications = 1
        MarketDataServices = 2
        OrderServices = 3
        AccountServices = 4
        Token_Refresh = 5

        NDR_Processing_Services = 9
    End Enum
    ''' <summary>
    ''' The field is not serialized, so after deserialization it is Nothing, and the Master getter
    ''' fetches and caches it again on first use.
    ''' </summary>
    <NonSerialized()> Dim _Master As MasterApplication
    Protected ReadOnly Property Master As MasterApplication
        Get
            If _Master Is Nothing Then _Master = A.MasterHolder.GetMaster
            Return _Master
        End Get
    End Property
    Overridable Function GetURLBasedOnSubServiceThread(dr As DataRouter) As String
        GetURLBasedOnSubServiceThread = Nothing
    End Function
    Dim _HostSource As String
    Friend Function GetHost() As String
        ' Because an empty host also equals Nothing, an empty value from the master is requested
        ' again on every call.
        If _HostSource = Nothing Then
            _HostSource = Master.GetHost()
        End If
        Return _HostSource
    End Function
    Function GetBarHistoryBaseURL(e As garleDor.Data.DataFeedArgument) As String
        ' The query carries the symbol, the bar history type as an integer, the intraday minutes,
        ' the timeout in seconds, and the start and end times as tick counts.
        Return String.Format("/ws/DataFeed.aspx?Symbol={0}&t={2}&m={3}&o={4}&S={5}&E={6}",
                             e.Symbol,
                             "OLDDaysBack",
                             CType(e.BarHistoryType, Integer),
                             e.IntradayMinutes,
                             e.TimeOutInSecs,
                             e.StartTime.Ticks, e.Endtime.Ticks)
    End Function
    ''' <summary>
    ''' Only service paths 410 and 411 get a URL; every other path returns Nothing. If the request
    ''' object cannot be cast, the exception is swallowed and Nothing is returned. A Nothing request
    ''' object yields an empty OrderProcessParameters instead.
    ''' </summary>
    Overridable Function GetURLBasedOnSubService(dr As DataRouter) As OrderProcessParameters
        Try
            Select Case dr.ServicePath
                Case 410, 411
                Case Else
                    Return Nothing
            End Select
            Dim op As New OrderProcessParameters
            Dim dFA As New garleDor.Data.DataFeedArgument
            Dim h = CType(dr.OriginalRequestObject, HistQuoteDataBaseRequest)
            If h Is Nothing Then Return op
            If h.IsValid Then
                ' Normalizing happens before the intraday check and before the times are copied,
                ' so the URL uses the adjusted interval and span.
                h.NormalizeIntervalAndTimeSpan()
                If h.IsIntradayRequest Then
                    With dFA
                        .Symbol = h.Quote.symbol
                        .IntradayMinutes = h.Interval
                        .BarHistoryType = h.BarHistoryType
                        .StartTime = h.StartTime
                        .Endtime = h.EndTime
                    End With
                    op.URL = "http://www.chartfeed.example" & GetBarHistoryBaseURL(dFA)
                Else
                    op.URL = SylaTro.Financials.Historical.GetEODDataURL(h.Quote.symbol, h.StartTime, h.EndTime)
                End If
            Else
                ' An invalid request gets no URL; its errors are copied onto the parameters for
                ' the caller to inspect.
                op.Errors.Add(h.Errors)
            End If
            Return op
        Catch

        End Try
        Return Nothing
    End Function
    Overridable Sub Services_DoWork_Thread(sender As Object, e As DoWorkEventArgs)

    End Sub
    Overridable Sub RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        Try
            If e.Cancelled = True Then

            ElseIf e.Error IsNot Nothing Then
                System.Diagnostics.Trace.TraceError(e.Error.ToString())

            ElseIf e.Result IsNot Nothing Then

                ' Only a completed result with a value is forwarded. Cancelled runs are dropped and
                ' failed runs are traced.
                Master.DataManager.ProcessDataFromProvider(e.Result)
            End If
        Catch ex As Exception
            ' Failures inside the data manager are only traced, so the completion handler never
            ' throws back into the worker.
            System.Diagnostics.Trace.TraceError(ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Market data and any unlisted type get 1000, while NDR processing gets 25.
    ''' </summary>
    Protected Overridable Function MinRequestTime(t As EnumServicesTypes) As Integer
        Select Case t
            Case EnumServicesTypes.MarketDataServices
                Return 1000
            Case EnumServicesTypes.NDR_Processing_Services
                Return 25
        End Select
        Return 1000
    End Function
    Protected Overridable Function GetBaseProcessPostParameters(url As String) As OrderProcessParameters
        Dim i As New OrderProcessParameters
        i.URL = url
        Return i
    End Function
    ''' <summary>
    ''' A raw order is sent unchanged. Otherwise the placement rules run first, so the converter
    ''' sees the rule-adjusted order.
    ''' </summary>
    Friend Overridable Function PlaceOrder(o As Order) As OrderProcessParameters
        PlaceOrder = New OrderProcessParameters
        If o.HasRawOrder() Then
            PlaceOrder.Data = o.RawOrder
        Else
            o.ApplyRulesJustBeforeOrderPlacement()
            PlaceOrder.Data = A.FixOrderConverter.CreatePlaceOrder(o)
        End If
    End Function
    Friend Overridable Function CancelOrder(o As OrderBase) As OrderProcessParameters
        CancelOrder = New OrderProcessParameters
        CancelOrder.Data = A.FixOrderConverter.CreateCancelOrder(o)
    End Function
    ''' <summary>
    ''' These overloads forward the stored OAuth token and secret to the overloads that take
    ''' credentials explicitly. Those return Nothing here unless a subclass overrides them.
    ''' </summary>
    Friend Overridable Function GetOptionChains(underlyingSymbol As String, skipAdjusted As String, chainType As String, expirationYear As String, expirationMonth As String) As String
        Return GetOptionChains(OAuth_Token, OAuth_Token_Secret, underlyingSymbol, skipAdjusted, chainType, expirationYear, expirationMonth)
    End Function
    Friend Overridable Function ProductLookup(company As String, type As String) As String
        Return ProductLookup(OAuth_Token, OAuth_Token_Secret, company, type)
    End Function
    Friend Overridable Function ProductLookup(oauth_access_token As String, oauth_access_secret As String, company As String, type As String) As String
        Return Nothing
    End Function

    Friend Overridable Function GetOptionChains(oauth_access_token As String, oauth_access_secret As String, underlyingSymbol As String, skipAdjusted As String, chainType As String, expirationYear As String, expirationMonth As String) As String
        Return Nothing
    End Function
    Friend Overridable Function GetMarketIndicies(oauth_access_token As String, oauth_access_secret As String, indexSymbol As String) As String
        Return Nothing
    End Function
    Friend Overridable Function GetOptionExpireDates(underlyingSymbol As String) As String
        Return GetOptionExpireDates(OAuth_Token, OAuth_Token_Secret, underlyingSymbol)
    End Function
    Friend Overridable Function GetOptionExpireDates(oauth_access_token As String, oauth_access_secret As String, underlyingSymbol As String) As String
        Return Nothing
    End Function
    ''' <summary>
    ''' Expects comma-separated fields: a timestamp laid out as yyyyMMddHHmmss, then open, high,
    ''' low, close and volume, converted implicitly from strings. A line with fewer than six fields
    ''' or a shorter timestamp throws.
    ''' </summary>
    Function FromActiveTick(s As String) As Data.HistoricalDataPoint
        Dim r = s.Trim.Split(",")
        Dim DT = r(0)
        FromActiveTick = New Data.HistoricalDataPoint With {.Date = New Date(CInt(DT.Substring(0, 4)), CInt(DT.Substring(4, 2)), CInt(DT.Substring(6, 2)), CInt(DT.Substring(8, 2)), CInt(DT.Substring(10, 2)), CInt(DT.Substring(2 * 6, 2))), .Open = r(1), .High = r(2), .Low = r(3), .Close = r(4), .Volume = r(5)}
    End Function
    ''' <summary>
    ''' Only ChartsRequest is handled; other subtypes, and any exception such as a failed cast of
    ''' the request, return Nothing.
    ''' </summary>
    Protected Function ProcessCommonChartData(e As EnumServicesSubTypes, ChartData As String, dr As DataRouter) As Object
        Try
            Select Case e
                Case EnumServicesSubTypes.ChartsRequest
                    Dim hd = CType(dr.OriginalRequestObject, HistQuoteDataBaseRequest)
                    Dim hdpc As New Data.HistoricalDataPointChain(hd)
                    If hd.IsIntradayRequest Then
                        If ChartData = "INVALID_REQUEST" Then
                            hdpc.DataReturnedInvalid = True
                        Else
                            Try
                                ' Lines are split on carriage return, and Trim in FromActiveTick
                                ' removes a following line feed. One try block wraps the whole
                                ' loop, so the first bad line silently stops parsing, but the
                                ' points already added are kept.
                                Dim r = ChartData.Split(vbCr)
                                ' A response without at least one line break is treated as no
                                ' data.
                                If r.Length >= 2 Then
                                    For Each Dp In r
                                        hdpc.Add(FromActiveTick(Dp))
                                    Next
                                Else
                                    hdpc.Errors.Add("No Data")
                                End If
                            Catch : End Try
                        End If
                    Else
                        ' Daily data is accepted only when this header row is present; otherwise
                        ' an empty chain is returned.
                        If ChartData <> Nothing AndAlso ChartData.Contains("Date,Open,High,Low,Close,Volume,Adj Close") Then
                            Dim r = ChartData.Split(vbLf)
                            Dim tokns As String()
                            Dim LastLine = r.Count - 1
                            Dim d As New Data.HistoricalDataPoint
                            ' Lines are walked from last to first and stop before index 0, so the
                            ' header is skipped and points are added in reverse file order.
                            For li = LastLine To 1 Step -1
                                Try
                                    tokns = r(li).Split(",")
                                    ' Blank lines, such as a trailing newline, yield a single
                                    ' token and are skipped. Malformed lines are dropped one at a
                                    ' time by the inner Catch.
                                    If tokns.Length > 1 Then
                                        d = New Data.HistoricalDataPoint
                                        With d
                                            .Date = tokns(0)
                                            .Open = tokns(1)
                                            .High = tokns(2)
                                            .Low = tokns(3)
                                            .Close = tokns(4)
                                            .Volume = tokns(5)
                                        End With
                                        hdpc.Add(d)
                                    End If
                                Catch : End Try
                            Next
                            ' Trims points dated before the earlier of the start and end times, so
                            ' a request with swapped times still keeps the intended range.
                            hdpc.TruncateBefore(New Date(Math.Min(hd.StartTime.Ticks, hd.EndTime.Ticks)))
                        End If
                    End If
                    Return hdpc
            End Select
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
End Class
End Namespace
