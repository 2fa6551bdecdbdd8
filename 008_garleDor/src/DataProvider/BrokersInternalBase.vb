' Base class for broker data providers that routes every account, quote, option, chart, order and
' token request through one synchronous pipeline. Each public Request method builds a DataRouter
' tagged with a service subtype, optionally attaches request data, and hands it to
' RunServiceRequest (or directly to Services_DoWork_Thread), which unwraps the router in the
' result into a ProviderDataResponseBasic. Order and chart requests then check the payload and set
' the response status before it is wrapped in a typed response. Streaming quotes come from a
' lazily created StreamingDataHelper whose data event is re-raised to subscribers.
Imports garleDor.Linx.Server
Imports garleDor.DataProvider.external
Imports System.ComponentModel
Imports System.Windows.Media
Imports garleDor.DataProvider.Converters._Converters
Imports garleDor.Const
Imports garleDor.Abstracts

Namespace DataProvider
''' <summary>
''' Abstract broker base; subclasses supply KeyName, MinRequestTime and the Services_DoWork_Thread
''' work that actually answers each DataRouter.
''' </summary>
<Serializable>
Public MustInherit Class BrokersInternalBase
    Inherits DataProviderBaseExtension

#Region "Properties"
    Public Property APIHost As String
    Public Property IsTestMode As Boolean
#End Region

#Region "Streaming"

    Public Event OnStreamingDataReady(ByVal e As String)

    ''' <summary>
    ''' Lazily creates the helper on first access. Because the backing field is declared WithEvents,
    ''' this assignment also hooks OnStreamingDataReadyEventMethodCaller, so stream events flow only
    ''' after something has touched this property.
    ''' </summary>
    Friend ReadOnly Property StreamingHelper As StreamingDataHelper
        Get
            If _StreamingHelper Is Nothing Then _StreamingHelper = New StreamingDataHelper()
            Return _StreamingHelper
        End Get
    End Property

    ''' <summary>
    ''' Reading this property creates the streaming helper if it does not exist yet, so a fresh
    ''' provider reports whatever IsBusy returns for a new helper.
    ''' </summary>
    Public Overrides ReadOnly Property IsStreamingEquityQuotes As Boolean
        Get
            Return StreamingHelper.IsBusy
        End Get

    End Property

    Private WithEvents _StreamingHelper As StreamingDataHelper
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
        ' Uses the field rather than the property so that disposal does not create a helper that
        ' was never used.
        If Not _StreamingHelper Is Nothing Then _StreamingHelper.Dispose()
    End Sub

    Public Overrides Sub CancelPendingRequest()
        MyBase.CancelPendingRequest()
        ' Disconnects the stream only if one was created; like Dispose, it avoids the lazy getter.
        If Not _StreamingHelper Is Nothing Then _StreamingHelper.DisConnect()
    End Sub
#End Region

#Region "Broker Configuration Properties"
    ''' <summary>
    ''' Builds three service groups (account, market data, order), each with its own fixed,
    ''' non-editable rate limit taken from MinRequestTime for that service type, so the numbers
    ''' depend on the subclass.
    ''' </summary>
    Public Overrides Function GetSupportedServicesMapping() As List(Of garleDor.Provider.ProviderServicesMap)
        Dim ListOfProviderServices = New List(Of garleDor.Provider.ProviderServicesMap)

        Dim NewProviderService As New garleDor.Provider.ProviderServicesMap

#Region "Account Services"
        NewProviderService = New garleDor.Provider.ProviderServicesMap

        With NewProviderService
            .Services.Add(New garleDor.Provider.ProviderServicesMapDetail(garleDor.Provider.ProviderBase.EnumProviderServices.AccountList, 1))
            .Services.Add(New garleDor.Provider.ProviderServicesMapDetail(garleDor.Provider.ProviderBase.EnumProviderServices.AccountBalances, 1))
            .Services.Add(New garleDor.Provider.ProviderServicesMapDetail(garleDor.Provider.ProviderBase.EnumProviderServices.AccountPositions, 1))
            ' MinRequestTime is read as milliseconds, so a value of 250 yields a 250 ms minimum
            ' gap between account requests.
            .RateLimit = TimeSpan.FromMilliseconds(MinRequestTime(EnumServicesTypes.AccountServices))
            .RateLimitIsEditable = False
        End With

        ListOfProviderServices.Add(NewProviderService)
#End Region

#Region "Market Data Services"
        NewProviderService = New garleDor.Provider.ProviderServicesMap
        With NewProviderService
            .Services.Add(New garleDor.Provider.ProviderServicesMapDetail(garleDor.Provider.ProviderBase.EnumProviderServices.TopListItem, 25))
            .Services.Add(New garleDor.Provider.ProviderServicesMapDetail(garleDor.Provider.ProviderBase.EnumProviderServices.Charts, 1))
            .Services.Add(New garleDor.Provider.ProviderServicesMapDetail(garleDor.Provider.ProviderBase.EnumProviderServices.OptionChains, 1))
            .Services.Add(New garleDor.Provider.ProviderServicesMapDetail(garleDor.Provider.ProviderBase.EnumProviderServices.Quotes, 1))

            .RateLimit = TimeSpan.FromMilliseconds(MinRequestTime(EnumServicesTypes.MarketDataServices))
            .RateLimitIsEditable = False

        End With

        ListOfProviderServices.Add(NewProviderService)
#End Region

#Region "Order Services"
        NewProviderService = New Provider.ProviderServicesMap
        With NewProviderService
            .Services.Add(New garleDor.Provider.ProviderServicesMapDetail(garleDor.Provider.ProviderBase.EnumProviderServices.OrderCancellation, 1))
            .Services.Add(New garleDor.Provider.ProviderServicesMapDetail(garleDor.Provider.ProviderBase.EnumProviderServices.OrderPlacement, 1))

            .RateLimit = TimeSpan.FromMilliseconds(MinRequestTime(EnumServicesTypes.OrderServices))
            .RateLimitIsEditable = False
        End With

        ListOfProviderServices.Add(NewProviderService)
#End Region

        Return ListOfProviderServices

    End Function
#End Region

#Region "TS HELPER"
    ''' <summary>
    ''' Returns whole seconds since the Unix epoch as a string; Convert.ToInt64 rounds the
    ''' fractional seconds to the nearest integer, so 90.6 seconds gives "91".
    ''' </summary>
    Public Shared Function GenerateTimeStamp() As String
        Return Convert.ToInt64((DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, 0)).TotalSeconds).ToString()
    End Function
    ''' <summary>
    ''' Turns "a?x=1&amp;y=2" into {x:1, y:2}. VB string comparison with Nothing also matches an
    ''' empty string, so both null and empty input return Nothing.
    ''' </summary>
    Public Shared Function ParseQuerystring(ByVal e As String) As Dictionary(Of String, String)
        If e = Nothing Then Return Nothing
        ' Everything up to and including the first "?" is dropped, so both full URLs and bare
        ' query strings are accepted.
        If e.Contains("?") Then e = e.Substring(e.IndexOf("?") + 1)

        Dim dict = New Dictionary(Of String, String)()
        Dim strlets As String() = e.Split("&")
        For Each parameter As String In strlets
            ' Each pair is split on "=" and only the first two parts are kept, so "k=a=b" stores
            ' "a". A repeated key makes Dictionary.Add throw, and a pair with no "=" throws an
            ' index exception.
            dict.Add(parameter.Split("=")(0), parameter.Split("=")(1))
        Next
        Return dict
    End Function
#End Region

#Region "Resources"
    Overrides ReadOnly Property Icon16 As ImageSource
        Get
            ' The resource name is built from KeyName, e.g. KeyName "ABC" resolves to
            ' BROKER_ABC_16.png in the application's Graphics folder.
            Dim uriSource = $"pack://application:,,,/Resources/Graphics/BROKER_{KeyName}_16.png"
            Try
                ' ImageSourceConverter throws when the pack resource cannot be found or decoded;
                ' the catch turns that into a Nothing icon.
                Return New ImageSourceConverter().ConvertFromString(uriSource)
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Overrides ReadOnly Property IconBanner As ImageSource
        Get
            ' Same as Icon16 but without the size suffix, e.g. BROKER_ABC.png.
            Dim uriSource = $"pack://application:,,,/Resources/Graphics/BROKER_{KeyName}.png"
            Try
                Return New ImageSourceConverter().ConvertFromString(uriSource)
            Catch
                Return Nothing
            End Try
        End Get
    End Property
#End Region

#Region "INTERNAL PROVIDER GENERIC"


    ''' <summary>
    ''' Calls the worker synchronously with no sender and reads Result directly, instead of going
    ''' through RunServiceRequest.
    ''' </summary>
    Public Overrides Function RequestAccountList() As Provider.ProviderDataResponse(Of IEnumerable(Of Account))

        Dim _DataRouter As New Data.DataContainers.DataRouter(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.AccountList)

        Dim _EventArgs As New DoWorkEventArgs(_DataRouter)
        Services_DoWork_Thread(Nothing, _EventArgs)

        ' Only a non-cancelled result whose router holds an IEnumerable(Of Account) counts as
        ' success; anything else falls through to an empty list marked Empty rather than NoData.
        If _EventArgs.Cancel = False Then
            If Not _EventArgs.Result Is Nothing Then
                If TypeOf (_EventArgs.Result) Is Data.DataContainers.DataRouter Then
                    If TypeOf (DirectCast(_EventArgs.Result, Data.DataContainers.DataRouter).Data) Is IEnumerable(Of Account) Then
                        Return (New Provider.ProviderDataResponse(Of IEnumerable(Of Account))(DirectCast(DirectCast(_EventArgs.Result, Data.DataContainers.DataRouter).Data, IEnumerable(Of Account))))
                    End If
                End If
            End If
        End If

        Return (New Provider.ProviderDataResponse(Of IEnumerable(Of Account))(New List(Of Account), Provider.ProviderDataResponseStatus.EnumResponseStatus.Empty))

    End Function

    Public Overrides Function RequestEquityTopList(ByVal ListOfTopListKeys As IEnumerable(Of String)) As Provider.ProviderDataResponse(Of IEnumerable(Of EquityTopListQuote))
        ' The top-list keys travel as the router's Data, set inside RunServiceRequest.
        Return New Provider.ProviderDataResponse(Of IEnumerable(Of EquityTopListQuote))(RunServiceRequest(New Data.DataContainers.DataRouter(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Equity_Top_List), ListOfTopListKeys))
    End Function

    Public Overrides Function RequestEquityQuotes(l As IEnumerable(Of Quote)) As Provider.ProviderDataResponse(Of IEnumerable(Of Quote))
        Return New Provider.ProviderDataResponse(Of IEnumerable(Of Quote))(RunServiceRequest(New Data.DataContainers.DataRouter(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Quote), l))
    End Function

    Public Overrides Function RequestAccountBalance(e As String) As Provider.ProviderDataResponse(Of IEnumerable(Of AccountBalance))
        Dim _request = New Data.DataContainers.DataRouter(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.AccountBalanceRequest)
        ' The account id is passed twice, as the ACCTID parameter and as Data, so the worker can
        ' read it from either place.
        _request.AdditionalParameters("ACCTID") = e
        Return New Provider.ProviderDataResponse(Of IEnumerable(Of AccountBalance))(RunServiceRequest(_request, e))
    End Function

    Public Overrides Function RequestAccountPositions(e As String) As Provider.ProviderDataResponse(Of IEnumerable(Of AccountPosition))
        Dim _request = New Data.DataContainers.DataRouter(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.AccountPositionsRequest)
        _request.AdditionalParameters("ACCTID") = e
        Return New Provider.ProviderDataResponse(Of IEnumerable(Of AccountPosition))(RunServiceRequest(_request, e))
    End Function

    Public Overrides Function RequestOptionChainExpirationDates(e As OptionChainExpirationDateRequest) As Provider.ProviderDataResponse(Of IEnumerable(Of OptionChainExpirationDate))
        Dim _request = New Data.DataContainers.DataRouter(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.OptionExpiredatesRequest)
        ' OriginalRequestObject is set here, but RunServiceRequest overwrites it with the same
        ' object when the request derives from BaseAbstract.
        _request.OriginalRequestObject = e
        Return New Provider.ProviderDataResponse(Of IEnumerable(Of OptionChainExpirationDate))(RunServiceRequest(_request, e))
    End Function


    Public Overrides Function RequestOptionChain(e As OptionChainRequest) As Provider.ProviderDataResponse(Of IEnumerable(Of OptionChain))
        Dim _request = New Data.DataContainers.DataRouter(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.OptionChainRequest)
        _request.OriginalRequestObject = e
        Return New Provider.ProviderDataResponse(Of IEnumerable(Of OptionChain))(RunServiceRequest(_request, e))
    End Function

    Public Overrides Function RequestOrderList(e As String) As Provider.ProviderDataResponse(Of IEnumerable(Of OrderList))
        Dim _request = New Data.DataContainers.DataRouter(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.OrderListRequest)
        _request.AdditionalParameters("ACCTID") = e
        Return New Provider.ProviderDataResponse(Of IEnumerable(Of OrderList))(RunServiceRequest(_request, e))
    End Function

    Public Overrides Function RequestTokenRefresh() As Provider.ProviderDataResponse(Of Boolean)
        Dim _request = New Data.DataContainers.DataRouter(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Token_Refresh)
        ' No payload is sent; the Boolean result is accepted because RunServiceRequest lets
        ' Boolean data through.
        Return New Provider.ProviderDataResponse(Of Boolean)(RunServiceRequest(_request, Nothing))
    End Function

    ''' <summary>
    ''' Sets the response status in place from the returned order. Data must be an OrderList or a
    ''' DataRouter wrapping one; anything else is an Error.
    ''' </summary>
    Private Sub ValidateOrderResponse(oResponseBasic As Provider.ProviderDataResponseBasic)

        If oResponseBasic.DataIsNothing Then
            oResponseBasic.Status = Provider.ProviderDataResponseStatus.EnumResponseStatus.Error
            Exit Sub
        End If

        If Not TypeOf (oResponseBasic.Data) Is Abstracts.OrderList Then
            If Not TypeOf (oResponseBasic.Data) Is Data.DataContainers.DataRouter Then
                oResponseBasic.Status = Provider.ProviderDataResponseStatus.EnumResponseStatus.Error
                Exit Sub
            End If
        End If

        Dim oOrder As Abstracts.OrderList = Nothing

        If TypeOf (oResponseBasic.Data) Is Data.DataContainers.DataRouter Then
            If Not CType(oResponseBasic.Data, Data.DataContainers.DataRouter).Data Is Nothing AndAlso TypeOf CType(oResponseBasic.Data, Data.DataContainers.DataRouter).Data Is Abstracts.OrderList Then
                ' A copy of the order is taken, and only its orderStatus is read, so the returned
                ' Data object itself is not changed.
                oOrder = DirectCast(DirectCast(CType(oResponseBasic.Data, Data.DataContainers.DataRouter).Data, Abstracts.OrderList).Copy(), Abstracts.OrderList)
            End If
        Else

            oOrder = DirectCast(DirectCast(oResponseBasic.Data, Abstracts.OrderList).Copy(), Abstracts.OrderList)

        End If

        If Not oOrder Is Nothing Then
            ' Zero_Unknown and New_ReadyForTransmit are treated as failures because they show the
            ' broker has not accepted the order; every other status counts as Success.
            Select Case oOrder.orderStatus
                Case Abstracts.OrderList.EnumOrderStatus.Zero_Unknown
                    oResponseBasic.Status = Provider.ProviderDataResponseStatus.EnumResponseStatus.Error
                Case Abstracts.OrderList.EnumOrderStatus.New_ReadyForTransmit
                    oResponseBasic.Status = Provider.ProviderDataResponseStatus.EnumResponseStatus.Error
                Case Else
                    oResponseBasic.Status = Provider.ProviderDataResponseStatus.EnumResponseStatus.Success
            End Select


        Else

            oResponseBasic.Status = Provider.ProviderDataResponseStatus.EnumResponseStatus.Error
            Exit Sub

        End If
    End Sub

    Public Overrides Function RequestOrderCancel(ByVal e As OrderList) As Provider.ProviderDataResponse(Of OrderList)
        Dim _request = New Data.DataContainers.DataRouter(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Order_Que_Cancel)
        ' Data is set here and again inside RunServiceRequest with the same order object.
        _request.Data = e
#Disable Warning BC42016
        ' RunServiceRequest is typed As Object, but both of its return paths build a
        ' ProviderDataResponseBasic, so this narrowing always holds.
        Dim _providerResponse As Provider.ProviderDataResponseBasic = RunServiceRequest(_request, e)
#Enable Warning BC42016
        ' Runs before wrapping, so the status set by validation replaces the NoData or Success
        ' status RunServiceRequest picked.
        ValidateOrderResponse(_providerResponse)

        Return New Provider.ProviderDataResponse(Of OrderList)(_providerResponse)
    End Function

    Public Overrides Function RequestOrderPlacement(ByVal e As Order) As Provider.ProviderDataResponse(Of OrderList)
        ' Placement sends an Order but expects an OrderList back; ValidateOrderResponse decides
        ' success from that returned order's status.
        Dim _request As New Data.DataContainers.DataRouter(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Order_Que)
        _request.Data = e

#Disable Warning BC42016
        Dim _providerResponse As Provider.ProviderDataResponseBasic = RunServiceRequest(_request, e)
#Enable Warning BC42016
        ValidateOrderResponse(_providerResponse)

        Return New Provider.ProviderDataResponse(Of OrderList)(_providerResponse)
    End Function

    Public Overrides Function RequestChartData(fr As Data.HistQuoteDataBaseRequest) As Provider.ProviderDataResponse(Of Data.HistoricalDataPointChain)
        Dim _request = New Data.DataContainers.DataRouter(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.ChartsRequest)
        _request.OriginalRequestObject = fr

        Dim _ProviderResponse As Provider.ProviderDataResponseBasic = RunServiceRequest(_request, fr)
        ' A missing payload is marked Error rather than NoData, unlike the generic path.
        If _ProviderResponse.DataIsNothing Then
            _ProviderResponse.Status = Provider.ProviderDataResponseStatus.EnumResponseStatus.Error
        Else

            With _ProviderResponse
                If TypeOf (.Data) Is Data.HistoricalDataPointChain Then

                    ' Invalid data wins over readiness. A chain that is valid but not ready yet is
                    ' reported as Busy, so callers can retry instead of treating it as a failure.
                    If CType(.Data, Data.HistoricalDataPointChain).DataReturnedInvalid Then
                        _ProviderResponse.Status = Provider.ProviderDataResponseStatus.EnumResponseStatus.Error
                    ElseIf CType(.Data, Data.HistoricalDataPointChain).IsDataReady = True Then
                        _ProviderResponse.Status = Provider.ProviderDataResponseStatus.EnumResponseStatus.Success
                    Else
                        _ProviderResponse.Status = Provider.ProviderDataResponseStatus.EnumResponseStatus.Busy
                    End If
                Else
                    _ProviderResponse.Status = Provider.ProviderDataResponseStatus.EnumResponseStatus.Error
                End If

            End With
        End If

        Return New Provider.ProviderDataResponse(Of Data.HistoricalDataPointChain)(_ProviderResponse)

    End Function

    ''' <summary>
    ''' The shared synchronous path: it fills the router, runs the worker on the calling thread and
    ''' turns the router in the result into a ProviderDataResponseBasic.
    ''' </summary>
    Private Function RunServiceRequest(future_object As Data.DataContainers.DataRouter, data As Object) As Object
        Dim e As New DoWorkEventArgs(future_object)
        ' Overwrites any Data the caller already set with the data argument, so Nothing here
        ' clears it.
        future_object.Data = data
        ' Only BaseAbstract requests replace OriginalRequestObject; other request types keep any
        ' value the caller set.
        If TypeOf (data) Is Abstracts.BaseAbstract Then
            future_object.OriginalRequestObject = DirectCast(data, Abstracts.BaseAbstract)
        End If
        Services_DoWork_Thread(Nothing, e)

        If e.Cancel = False Then
            If Not e.Result Is Nothing Then
                If TypeOf (e.Result) Is Data.DataContainers.DataRouter Then
                    ' Only payloads that are an IEnumerable (strings included), a
                    ' SuperBaseAbstract, a nested DataRouter or a Boolean are accepted. A Nothing
                    ' payload fails every TypeOf test and drops to the final NoData response.
                    If TypeOf (DirectCast(e.Result, Data.DataContainers.DataRouter).Data) Is IEnumerable OrElse TypeOf (DirectCast(e.Result, Data.DataContainers.DataRouter).Data) Is Abstracts.SuperBaseAbstract OrElse TypeOf (DirectCast(e.Result, Data.DataContainers.DataRouter).Data) Is Data.DataContainers.DataRouter OrElse TypeOf (DirectCast(e.Result, Data.DataContainers.DataRouter).Data) Is Boolean Then
                        Dim d = DirectCast(e.Result, Data.DataContainers.DataRouter).Data
                        If TypeOf (d) Is Data.DataContainers.DataRouter Then
                            ' A nested router that reports errors is discarded, so the caller gets
                            ' NoData instead of a router carrying errors.
                            If DirectCast(d, Data.DataContainers.DataRouter).HasErrors Then
                                d = Nothing
                            End If
                        End If
                        ' Inside this branch d is Nothing only when an error router was dropped,
                        ' so NoData here means a worker-side error, and Success means any accepted
                        ' payload.
                        Return New Provider.ProviderDataResponseBasic(d, If(d Is Nothing, Provider.ProviderDataResponseStatus.EnumResponseStatus.NoData, Provider.ProviderDataResponseStatus.EnumResponseStatus.Success))
                    End If
                End If
            End If
        End If

        Return New Provider.ProviderDataResponseBasic(Nothing, Provider.ProviderDataResponseStatus.EnumResponseStatus.NoData)
    End Function

#End Region

#Region "Streaming Data for Equities"
    ''' <summary>
    ''' Thread-safe queue created with each instance, so producers and consumers on different
    ''' threads can enqueue and dequeue streamed quotes without locking.
    ''' </summary>
    Public Property StreamingEquityQue As New Concurrent.ConcurrentQueue(Of Generics.StreamingObject(Of Abstracts.Quote))

    ''' <summary>
    ''' Re-raises the helper's raw string payload unchanged as this provider's OnStreamingDataReady
    ''' event. It is wired only once the lazy StreamingHelper getter has assigned the WithEvents
    ''' field.
    ''' </summary>
    Private Sub OnStreamingDataReadyEventMethodCaller(ByVal Streamdata As String) Handles _StreamingHelper.OnStreamDataReady
        RaiseEvent OnStreamingDataReady(Streamdata)
    End Sub

#End Region


End Class
End Namespace
