Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reactive.Linq
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Arguments
Imports garleDor.Data
Imports garleDor.Data.Collections
Imports garleDor.Data.DataContainers
Imports garleDor.Interfaces
Imports garleDor.Response


Namespace Core

    <Serializable>
    Public NotInheritable Class DataApplication : Inherits GenericItemsApplication : Implements IAddInDataApplicationInterface
        Implements IRequestOptionChainStrikes
        Implements IRequestOptionExpirationsDates
        Implements IRequestTicks


        Private CurrentOwnerItemGUID As String = Guid.NewGuid.ToString


        Const ChartExtetion As String = ".icd"

        Sub New(ByVal m As MasterApplication, d As IOApplication.EnumDataStore)
            MyBase.New(m, d)
        End Sub

#Region " Charting Application "

        Sub RemoveAllChartsFromDirectoryCache()
            Try
                If Directory.Exists(GetChartRootFolder) Then
                    Dim ls = Directory.GetFiles(GetChartRootFolder).ToList
                    ls.ForEach(Sub(f)
                                   Try
                                       File.Delete(f)
                                   Catch
                                   End Try
                               End Sub)
                End If
            Catch ex As Exception

            End Try
        End Sub


        Function GetAllChartDataByQuote(ByVal q As Quote) As List(Of HistoricalDataPointChain)
            Dim r = (From c As HistoricalDataPointChain In Master.DataManager.PoolOfCharts.Items
                    Where c.Symbol = q.symbol
                    Select c).ToList
            Return r
        End Function

        Function GetAllChartData() As List(Of HistoricalDataPointChain)
            Dim r = (From c As HistoricalDataPointChain In Master.DataManager.PoolOfCharts.Items
                    Select c).ToList
            Return r
        End Function

        Function GetAllQuotesData() As List(Of Quote)
            Dim r As New List(Of Quote)
            For Each i As BaseAbstract In Master.DataManager.PoolOfQuotes.Items
                r.Add(CType(i.Copy, Quote))
            Next
            Return r
        End Function

        Sub FlushAllQuotes()
            Master.DataManager.PoolOfQuotes.Items.Clear()
        End Sub

        Sub FlushAllCharts()
            Master.DataManager.PoolOfChartsRequest.MarkAllForRemoval()
            Master.DataManager.PoolOfCharts.MarkAllForRemoval()
            Master.DataManager.PoolOfChartsRequest.RemoveAllByMarkedForRemoval()
            Master.DataManager.PoolOfCharts.RemoveAllByMarkedForRemoval()
        End Sub

        Sub FlushChartsBySymbol(Symbol As String)
            Try
                Master.DataManager.PoolOfChartsRequest.Items.ForLoopSafeForRemoval(Sub(a As HistoricalDataPointChain)
                                                                                       If CommonShared.StringEquals(a.Symbol, Symbol) Then
                                                                                           Master.DataManager.PoolOfChartsRequest.Items.Remove(a)
                                                                                       End If
                                                                                   End Sub)
            Catch
            End Try
            Try
                Master.DataManager.PoolOfCharts.Items.ForLoopSafeForRemoval(Sub(a As HistoricalDataPointChain)
                                                                                If CommonShared.StringEquals(a.Symbol, Symbol) Then
                                                                                    Master.DataManager.PoolOfCharts.Items.Remove(a)
                                                                                End If
                                                                            End Sub)
            Catch
            End Try
        End Sub

        Function OHLCIntradayPrime(e As HistoricalDataPointChain) As BasicResponse
            Dim r As New BasicResponse
            Try
                If Not e.IsValid() Then
                    r.Errors.Add(e.Errors)
                End If
                If e.DataOwnerKey = Nothing Then
                    r.Errors.Add("DataOwnerKey is empty.")
                End If
                If e.Symbol = Nothing Then
                    r.Errors.Add("Symbol is empty.")
                End If
                If Master.DataManager.PoolOfCharts.Exist(e) Then
                    r.Errors.Add("Chart already exist.")
                End If

                If Not r.Errors.Any Then
                    Dim q As New HistoricalQuoteDataRequest
                    With q
                        .UseAutoTimeSpanForStartTime = True
                        .UseAutoTimeSpanForEndTime = False
                        .BarHistoryType = 0
                        .Interval = e.BarInterval
                        .Quote.symbol = e.Symbol
                        .Type = .Quote.type
                        .Time_Span = 0
                        .DataOwnerKey = e.DataOwnerKey
                        .DataSourceContext.CopyFrom(Master.DataSourceContext)
                        .Origin = SubscriptionObject.EnumDataOrigin.GS_User_Interface
                        .UseAutoTimeSpanForEndTime = False
                        .UseAutoTimeSpanForStartTime = True
                    End With
                    GetQuoteOrAdd(e.Symbol)
                    e.ID = q.ID


                    If Exist(e.ID) Then
                        Dim cLocal = GetChartHistoryChain(e.ID)
                        If cLocal IsNot Nothing Then
                            cLocal.Subscribe(e.DataOwnerKey)
                            If cLocal.DataOwnerKey = Nothing Then
                                cLocal.DataOwnerKey = e.DataOwnerKey
                            End If
                        End If
                    Else
                        e.AppendsQuoteData = True
                        With e
                            .Subscribe(e.DataOwnerKey)
                            .DataSourceContext.CopyFrom(Master.DataSourceContext)
                        End With
                        Master.DataManager.PoolOfCharts.Items.Add(e)
                    End If


                End If
            Catch ex As Exception
                r.Errors.Add(ex)
            End Try
            Return r
        End Function

        Friend Overrides Function ProcessBackGroundService() As DataRouter
            Return New DataRouter(DataPoolManager.EnumServicesSubTypes.Charts, Nothing, DataRouter.EnumDataRouterType.System_Processor)
        End Function

        Function GetChartRootFolder() As String
            Return Master.Applications.IO.GetApplicationPathFolder(AddInSystemInfoApplication.EnumSubDirectory.Charts)
        End Function

        Function GetChartPathsinUserSavedConfigurations() As List(Of String)
            Dim configfolder As String = Master.Applications.IO.GetApplicationPathFolder(AddInSystemInfoApplication.EnumSubDirectory.Config)
            Return Directory.GetFiles(configfolder, "*.ids_GSChart").ToList()
        End Function

        Function GetChartFilePath(ChartDataID As String) As String
            Return GetChartRootFolder() & ChartDataID & ChartExtetion
        End Function

        Function GetOHLCQuotesFilePath(ChartDataID As String) As String
            Return Master.Applications.IO.GetApplicationPathFolder(AddInSystemInfoApplication.EnumSubDirectory.OHLC_QUOTES) & ChartDataID & ChartExtetion
        End Function

        Friend Function ExistOnDisk(ChartDataID As String) As Boolean
            Return File.Exists(GetChartFilePath(ChartDataID))
        End Function

        Friend Function OHLCQuotesExistOnDisk(ChartDataID As String) As Boolean
            Return File.Exists(GetOHLCQuotesFilePath(ChartDataID))
        End Function

        Friend Function SaveChartDatatoDisk(o As HistoricalDataPointChain) As Boolean
            Try
                If o.Data.Count = 0 Then Return False
                Dim SavePath As String = GetChartFilePath(o.ID)
                If Not File.Exists(SavePath) Then
                    File.WriteAllText(SavePath, o.Save.ToString)
                End If
                Return True
            Catch
            End Try

            Return False
        End Function

        Friend Function SaveDatatoDisk(o As HistoricalDataPoint, r As HistQuoteDataBaseRequest) As Boolean
            Try
                Dim SavePath As String = GetOHLCQuotesFilePath(r.ID)
                If Not File.Exists(SavePath) Then
                    File.WriteAllText(SavePath, o.Save.ToString)
                End If
                Return True
            Catch
            End Try

            Return False
        End Function

        Friend Function LoadOHLCQuoteDataFromDisk(o As HistQuoteDataBaseRequest) As HistoricalDataPoint
            Return LoadOHLCQuoteDataFromDisk(o.ID)
        End Function

        Friend Function LoadOHLCQuoteDataFromDisk(ChartID As String) As HistoricalDataPoint
            Dim SavePath As String = GetOHLCQuotesFilePath(ChartID)
            If File.Exists(SavePath) Then
                Dim r As New HistoricalDataPoint
                Try
                    r.LoadFromXMLPart(File.ReadAllText(SavePath))
                Catch
                End Try
                Return r
            End If
            Return Nothing
        End Function

        Friend Function LoadChartDataFromDiskAndConvertIfNeed(r As HistQuoteDataBaseRequest) As HistoricalDataPointChain
            Dim c As HistoricalDataPointChain = Nothing
            If ExistOnDisk(r.ID) Then
                c = LoadChartDataFromDisk(r)
            Else
                If ExistOnDisk(r.GetID(HistQuoteDataBaseRequest.EnumBarInterval.Interval_1)) Then
                    c = LoadChartDataFromDisk(r.GetID(HistQuoteDataBaseRequest.EnumBarInterval.Interval_1))
                    If c IsNot Nothing Then
                        c = c.ConvertTo(r.Interval)
                        If r.SaveChartToDisk Then SaveChartDatatoDisk(c)
                    End If
                End If
            End If
            Return c
        End Function

        Friend Function LoadChartDataFromDisk(o As HistQuoteDataBaseRequest) As HistoricalDataPointChain
            Return LoadChartDataFromDisk(o.ID)
        End Function

        Friend Function LoadChartDataFromDisk(ChartID As String) As HistoricalDataPointChain
            Dim SavePath As String = GetChartFilePath(ChartID)
            If File.Exists(SavePath) Then
                Dim r As New HistoricalDataPointChain
                Try
                    r.LoadFromXMLPart(File.ReadAllText(SavePath))
                    SetPriceBasis(r)
                Catch
                End Try
                Return r
            End If
            Return Nothing
        End Function

        Friend Function GetChartHistoryChainRequest(ChartDataID As String) As HistQuoteDataBaseRequest
            Try
                Return Master.DataManager.PoolOfChartsRequest.Items.Where(Function(h As HistQuoteDataBaseRequest) h IsNot Nothing AndAlso CommonShared.StringEquals(h.ID, ChartDataID)).FirstOrDefault
            Catch
                Return Nothing
            End Try
        End Function

        Friend Function GetChartHistoryChain(ChartDataID As String) As HistoricalDataPointChain
            Try
                Return Master.DataManager.PoolOfCharts.Items.Where(Function(h As HistoricalDataPointChain) h IsNot Nothing AndAlso CommonShared.StringEquals(h.ID, ChartDataID)).FirstOrDefault
            Catch
                Return Nothing
            End Try
        End Function

        Friend Function ExistWithData(ChartDataID As String) As Boolean
            Return Master.DataManager.PoolOfCharts.Items.Where(
                    Function(h As HistoricalDataPointChain) h IsNot Nothing AndAlso CommonShared.StringEquals(h.ID, ChartDataID) AndAlso h.IsDataReady).Any
        End Function

        Friend Function Exist(ChartDataID As String) As Boolean
            Return Master.DataManager.PoolOfCharts.Items.Where(Function(h As HistoricalDataPointChain) h IsNot Nothing AndAlso CommonShared.StringEquals(h.ID, ChartDataID)).Any
        End Function

        Friend Function GetAllByOwnerKey(OwnerKey As String) As List(Of HistoricalDataPointChain)
            Return Master.DataManager.PoolOfCharts.Items.Where(Function(h As HistoricalDataPointChain) h IsNot Nothing AndAlso CommonShared.StringEquals(h.DataOwnerKey, OwnerKey)).Cast(Of HistoricalDataPointChain).ToList
        End Function

        Shared Function GetDefaultHistQuoteDataRequest(symbol As String, s As Date, e As Date) As HistQuoteDataBaseRequest
            Dim historyRequest As New HistQuoteDataBaseRequest() With {
            .EndTime = e,
                .StartTime = s,
                .BarHistoryType = 0,
                  .Quote = New Quote(symbol),
                  .Time_Span = HistQuoteDataBaseRequest.EnumBarTimeSpan.Day_1,
                  .SaveChartToDisk = True,
                  .AppendsQuoteData = False
             }
            Return historyRequest
        End Function

        Private Sub SubscribeChart(o As HistQuoteDataBaseRequest)
            If Not o.IsValid Then Exit Sub

            Dim q As String = o.ID
            Dim c As HistoricalDataPointChain = GetChartHistoryChain(q)
            If c Is Nothing Then
                If ExistOnDisk(q) Then
                    c = LoadChartDataFromDisk(o)
                    o.SaveChartToDisk = False
                Else
                    If ExistOnDisk(o.GetID(HistQuoteDataBaseRequest.EnumBarInterval.Interval_1)) Then
                        c = LoadChartDataFromDisk(o.GetID(HistQuoteDataBaseRequest.EnumBarInterval.Interval_1))
                        c = c.ConvertTo(o.Interval)
                        o.SaveChartToDisk = True
                    End If
                End If
                If c Is Nothing Then c = New HistoricalDataPointChain(o)

                With c
                    .Subscribe(o.DataOwnerKey)
                    .DataSourceContext.CopyFrom(o.DataSourceContext)
                    .DataOwnerKey = o.DataOwnerKey
                End With

                If Master.DataSourceContext.Route <> 0 Then
                    c.Clear()
                    c.AppendsQuoteData = True
                End If
                SetPriceBasis(c)
                Master.DataManager.PoolOfCharts.Items.Add(c)
            Else
                c.Subscribe(o.DataOwnerKey)
            End If

            If CanReqest(c) Then

                Dim req = GetChartHistoryChainRequest(q)
                Dim needRequest As Boolean
                If req Is Nothing OrElse req.IsExpired Then
                    needRequest = True
                Else
                    needRequest = False
                    req.IsDirty = False
                End If
                If needRequest And (o.DataSourceRoute = 0 OrElse
                    o.Interval = HistQuoteDataBaseRequest.EnumBarInterval.Interval_1) Then
                    Master.DataManager.AddToRequest(o, o.DataOwnerKey)
                End If
            End If
            If o.SaveChartToDisk Then SaveChartDatatoDisk(c)
        End Sub

        Friend Sub UnSubscribe(DataOwnerKey As String)
            Master.DataManager.PoolOfCharts.UnSubscribe(DataOwnerKey)
        End Sub

        Friend Sub UnSubscribe(o As HistQuoteDataBaseRequest)
            UnSubscribe(o.DataOwnerKey)
        End Sub

        Function PreviousDayOHLC(Symbol As String, t As Date) As HistoricalDataPoint
            Dim r1 As HistQuoteDataBaseRequest = GetIntraDayMultiDayHistQuoteDataBaseRequest(Symbol, t, True)
            If OHLCQuotesExistOnDisk(r1.ID) Then
                Return LoadOHLCQuoteDataFromDisk(r1)
            Else
                Dim q = GetIntraDayMultiDayChartData(Symbol, t)
                If q.IsDataReady Then
                    Dim ohlc = q.CompressToSingleDataPoint
                    SaveDatatoDisk(ohlc, r1)
                    Return ohlc
                Else
                    Return New HistoricalDataPoint(0, 0, 0, 0, 0, t)
                End If
            End If
        End Function

        Private Function GetIntraDayMultiDayChartData(Symbol As String, t As Date) As HistoricalDataPointChain
            Return GetIntraDayMultiDayChartData(Symbol, t, True)
        End Function

        Private Function GetIntraDayMultiDayChartData(Symbol As String, t As Date, IgnoreRequest As Boolean) As HistoricalDataPointChain
            Return GetIntraDayChartData(Symbol, MarketMath.GetConvertedToIntraDayStartTime(t), MarketMath.GetConvertedToIntraDayEndTime(t), IgnoreRequest)
        End Function

        Private Function GetIntraDayMultiDayHistQuoteDataBaseRequest(Symbol As String, t As Date, IgnoreRequest As Boolean) As HistQuoteDataBaseRequest
            Return GetIntraDayHistQuoteDataBaseRequest(Symbol, MarketMath.GetConvertedToIntraDayStartTime(t), MarketMath.GetConvertedToIntraDayEndTime(t), IgnoreRequest)
        End Function

        Private Function GetIntraDayHistQuoteDataBaseRequest(Symbol As String, s As Date, e As Date, IgnoreRequest As Boolean) As HistQuoteDataBaseRequest
            Dim r = GetDefaultHistQuoteDataRequest(Symbol, s, e)
            With r
                .Interval = HistQuoteDataBaseRequest.EnumBarInterval.Interval_1
                .ProcessQuoteRequest = Not IgnoreRequest
            End With
            Return r
        End Function

        Private Function GetIntraDayChartData(Symbol As String, s As Date, e As Date, IgnoreRequest As Boolean) As HistoricalDataPointChain
            Dim r As HistQuoteDataBaseRequest = GetIntraDayHistQuoteDataBaseRequest(Symbol, s, e, IgnoreRequest)
            Return GetChartData(r)
        End Function

        Function GetChartData(o As HistQuoteDataBaseRequest) As HistoricalDataPointChain
            If o.ProcessQuoteRequest Then
                If Not o.Quote.IsCustomRoutedQuote Then Master.DataManager.AddToRequest(o.Quote, o.DataOwnerKey)
            End If
            Dim c As HistoricalDataPointChain
            Dim key = o.ID
            o.IgnoreRequest = False
            Try
                If Master.DataSourceContext.Route <> 0 Then
                    If Not o.Quote.IsCustomRoutedQuote Then
                        'Request the History From GS
                        If o.Origin = SubscriptionObject.EnumDataOrigin.Indicator_Engines Then
                            If TypeOf o Is HistoricalQuoteDataRequest Then
                                With CType(o, HistoricalQuoteDataRequest)
                                    .UseAutoTimeSpanForEndTime = False
                                    .UseAutoTimeSpanForStartTime = False
                                End With
                            End If
                        End If
                        With o
                            .SaveChartToDisk = True
                            .DataOwnerKey = Master.DataSourceContext.Route.ToString
                        End With


                        If o.UseSyncStartEndTimeLogic Then
                            o.SyncStartEndTimes(Master.DataSourceContext)
                        End If

                        key = o.ID
                        If Exist(key) Then
                            'Check what we need to do with the Chart Request
                            Dim RealMaster = Master.GetRealMaster(Master.DataSourceContext.Route)
                            RealMaster.Applications.Data.RequestIntervalsFromQuoteFeed(o)
                            c = GetChartHistoryChain(key)
                        Else
                            o.AppendsQuoteData = False
                            Dim actualData = Master.GetRealMaster(Master.DataSourceContext.Route).Applications.Data.GetChartData(o)
                            If actualData IsNot Nothing Then
                                Dim tmp As HistoricalDataPointChain = CType(actualData.Copy, HistoricalDataPointChain)
                                tmp.Clear()
                                tmp.AppendsQuoteData = True
                                If Not Master.DataManager.PoolOfCharts.Exist(tmp) Then
                                    Master.DataManager.PoolOfCharts.Items.Add(tmp)
                                End If
                            End If
                            c = GetChartHistoryChain(key)
                        End If

                        Return c
                    End If
                End If
            Catch
            End Try

            SubscribeChart(o)

            Try
                If Exist(key) Then
                    c = GetChartHistoryChain(key)
                Else
                    c = SetPriceBasis(New HistoricalDataPointChain(o))
                End If
            Catch
                c = SetPriceBasis(New HistoricalDataPointChain(o))
            End Try
            Return c
        End Function

        Private Function CanReqest(o As HistoricalDataPointChain) As Boolean
            Return Not o.IsDataReady OrElse Not Exist(o.ID)
        End Function

        Sub CopyFrom(d As IEnumerable(Of HistoricalDataPointChain))
            With Master.DataManager.PoolOfCharts
                For Each c In d
                    .AddIfNotExist(c.CopyUsingBinary, c.DataOwnerKey)
                Next
            End With
        End Sub

        Sub RemoveItemsByDataOwnerKey(DataOwnerKey As String)
            Master.DataManager.PoolOfCharts.RemoveItemsByDataOwnerKey(DataOwnerKey)
        End Sub

        Sub MarkAllToIgnoreAppendLogic()
            For Each d As HistoricalDataPointChain In Master.DataManager.PoolOfCharts.Items
                d.AppendsQuoteData = False
            Next
        End Sub

        Sub RemoveAllCharts()
            Master.DataManager.PoolOfCharts.Items.Clear()
        End Sub

        Private Sub RequestIntervalsFromQuoteFeed(o As HistQuoteDataBaseRequest)
            If o.Interval <> HistQuoteDataBaseRequest.EnumBarInterval.Interval_1 AndAlso Exist(o.ID) AndAlso
                Not ExistWithData(o.ID) AndAlso
                    ExistWithData(o.GetID(HistQuoteDataBaseRequest.EnumBarInterval.Interval_1)) Then
                Try
                    Dim q = LoadChartDataFromDiskAndConvertIfNeed(o)
                    If q.IsDataReady Then GetChartHistoryChain(o.ID).Update(q)
                Catch
                End Try
            End If
        End Sub

        Friend Function SetPriceBasis(h As HistoricalDataPointChain) As HistoricalDataPointChain
            Try
                If h IsNot Nothing Then
                    If Abstracts.Quote.IsOptionSymbology(h.Symbol) Then
                        h.PriceBasis = Master.GetRealMaster(Master.DataSourceContext.Route).Applications.Config.Data.Option_Data_Price_Basis
                    Else
                        h.PriceBasis = Master.GetRealMaster(Master.DataSourceContext.Route).Applications.Config.Data.Stock_and_ETF_Data_Price_Basis
                    End If
                End If
            Catch
            End Try
            Return h
        End Function

        Function QuoteDJI() As Quote
            Return Master.DataManager.QuoteDJI(Master)
        End Function

        Function QuoteNasdaq() As Quote
            Return Master.DataManager.QuoteNasdaq(Master)
        End Function

        Function QuoteSP500() As Quote
            Return Master.DataManager.QuoteSP500(Master)
        End Function

        Function Quote(Symbol As String) As Quote
            Return Master.DataManager.GetQuoteOrAdd(New Quote(Symbol, Master))
        End Function

        Function QuoteByOwner(Symbol As String, OwnerKey As String) As Quote
            Return Master.DataManager.GetQuoteOrAdd(New Quote(Symbol, Master), OwnerKey)
        End Function

        Function GetOHLCSummary(Symbol As String, e As Date) As HistoricalDataPoint
            Dim d As HistoricalDataPointChain = OHLC(Symbol, HistQuoteDataBaseRequest.EnumBarInterval.Interval_60, e)
            Dim r As New HistoricalDataPoint
            If d.IsDataReady Then
                r = d.CompressToSingleDataPoint
            End If
            Return r
        End Function

        Function OHLC(e As InputIndicatorBase) As HistoricalDataPointChain
            If e.AdditionalChartRequestInstructions Is Nothing Then
                Return OHLC(e.Symbol, e.Interval, e.Time_Span, 0, e.IsSafeRequest(), e.Chart_DateStart, e.Chart_DateEnd)
            Else
                Return OHLCByAdditionalInstructions(e)
            End If
        End Function

        Private Function OHLCByAdditionalInstructions(input As InputIndicatorBase) As HistoricalDataPointChain
            Dim e As HistoricalQuoteDataRequest = input.AdditionalChartRequestInstructions
            If e IsNot Nothing Then
                If e.RequiresMultipleDays Then
                    Dim FromDate = e.EndTime
                    Dim daystocover = e.MultipleDays_Days_Back
                    Select Case e.MultipleDays_DaysType
                        Case HistoricalQuoteDataRequest.EnumMultipleDays_DaysType.Trading_Days

                            '' these days are not included we include today in case it's trading day
                        Case HistoricalQuoteDataRequest.EnumMultipleDays_DaysType.Days_From_Today
                            FromDate = FromDate.AddDays(1)
                            daystocover += 1
                    End Select

                    Return GetLastFullTradingDaysMerged(input.Symbol, input.Interval, daystocover, FromDate, e.Avoid_Weekends)
                End If
            End If
            Dim r As New HistoricalDataPointChain
            r.Errors.Add("AdditionalChartRequestIntructions requested but the Object is null")
            Return r
        End Function

        Function OHLC(e As TriggerInput) As HistoricalDataPointChain
            Return OHLC(e.Symbol, e.Interval, e.Time_Span)
        End Function

        Function GetOHLCHistQuoteDataRequest(Symbol As String, t As HistQuoteDataBaseRequest.EnumBarInterval, Day As Date) As HistoricalQuoteDataRequest
            Return GetOHLCHistQuoteDataRequest(Symbol, t, Day, 0)
        End Function

        Function GetOHLCHistQuoteDataRequest(Symbol As String, t As HistQuoteDataBaseRequest.EnumBarInterval, Day As Date, Truncated_Intervals As Integer) As HistoricalQuoteDataRequest
            Dim e As New HistoricalQuoteDataRequest
            With e
                .Quote.symbol = Symbol
                .Quote.ConvertFromOptionSymbology()
                .Type = .Quote.type
                .Interval = t
                .BarHistoryType = 0
                .UseAutoTimeSpanForEndTime = False
                .UseAutoTimeSpanForStartTime = False
                .StartTime = MarketMath.GetConvertedToIntraDayStartTime(Day)
                .EndTime = MarketMath.GetConvertedToIntraDayEndTime(Day)
                .DataOwnerKey = Me.CurrentOwnerItemGUID
                .DataSourceContext.CopyFrom(Master.DataSourceContext)
                .Origin = SubscriptionObject.EnumDataOrigin.Indicator_Engines
                .Truncated_Intervals = Truncated_Intervals
                .SaveChartToDisk = If(Day.ToShortDateString = Now.ToShortDateString, False, True)
            End With
            Return e
        End Function

        Function OHLC(Symbol As String, t As HistQuoteDataBaseRequest.EnumBarInterval, Day As Date) As HistoricalDataPointChain
            Return OHLC(Symbol, t, Day, 0)
        End Function

        Function OHLC(Symbol As String, t As HistQuoteDataBaseRequest.EnumBarInterval, Day As Date, truncate As Integer) As HistoricalDataPointChain
            Return OHLC(GetOHLCHistQuoteDataRequest(Symbol, t, Day, truncate))
        End Function

        Function OHLC(Symbol As String, t As HistQuoteDataBaseRequest.EnumBarInterval, s As HistQuoteDataBaseRequest.EnumBarTimeSpan) As HistoricalDataPointChain
            Return OHLC(Symbol, t, s, 0, False, Nothing, Nothing)
        End Function

        Function OHLC(Symbol As String, t As HistQuoteDataBaseRequest.EnumBarInterval, s As HistQuoteDataBaseRequest.EnumBarTimeSpan, Truncated_Intervals As Integer, Starttime As Date, Endtime As Date) As HistoricalDataPointChain
            Return OHLC(Symbol, t, s, Truncated_Intervals, False, Starttime, Endtime)
        End Function

        Function OHLC(Symbol As String, t As HistQuoteDataBaseRequest.EnumBarInterval, s As HistQuoteDataBaseRequest.EnumBarTimeSpan, Truncated_Intervals As Integer, IsSafeRequest As Boolean, Starttime As Date, Endtime As Date) As HistoricalDataPointChain
            Dim e As New HistoricalQuoteDataRequest
            With e
                .Quote.symbol = Symbol
                .Quote.ConvertFromOptionSymbology()
                .Type = .Quote.type
                .Interval = t
                .BarHistoryType = 0
                .Time_Span = s
                .DataOwnerKey = Me.CurrentOwnerItemGUID
                .DataSourceContext.CopyFrom(Master.DataSourceContext)
                .Origin = SubscriptionObject.EnumDataOrigin.Indicator_Engines
                .UseAutoTimeSpanForEndTime = False
                .UseAutoTimeSpanForStartTime = True
                .Truncated_Intervals = Truncated_Intervals
                .IsSafeRequest = IsSafeRequest
                If s = HistQuoteDataBaseRequest.EnumBarTimeSpan.Special_Defined_Period Then
                    .StartTime = Starttime
                    .EndTime = Endtime
                    .Time_Span = HistQuoteDataBaseRequest.EnumBarTimeSpan.None
                    .UseAutoTimeSpanForEndTime = False
                    .UseAutoTimeSpanForStartTime = False
                End If
            End With
            Return OHLC(e)
        End Function

        Private Function OHLC(e As HistoricalQuoteDataRequest) As HistoricalDataPointChain
            'Assume we are getting data from Master Application. 
            If e.IsSafeRequest AndAlso Not e.RequiresTruncation Then
                Return GetChartData(e)
            End If

            Dim c As HistoricalDataPointChain = CType(GetChartData(e).CopyUsingBinary, HistoricalDataPointChain)
            If e.RequiresTruncation Then c.Truncate(e.Truncated_Intervals)

            Return c
        End Function

        Function GetLastFullTradingDaysMerged(Symbol As String, t As HistQuoteDataBaseRequest.EnumBarInterval, NumberOfDays As Integer, EndingFrom As Date, avoidWeekends As Boolean) As HistoricalDataPointChain
            Dim r As List(Of HistoricalDataPointChain) = GetLastFullTradingDays(Symbol, t, NumberOfDays, EndingFrom, avoidWeekends)
            If r.Any Then
                Dim result As New HistoricalDataPointChain
                result.CopyContext(r(0))
                r.ForEach(Sub(h As HistoricalDataPointChain)
                              result.AddRange(h.Data)
                          End Sub)
                Return result
            Else
                Return New HistoricalDataPointChain
            End If
        End Function

        Function GetLastFullTradingDays(Symbol As String, t As HistQuoteDataBaseRequest.EnumBarInterval, NumberOfDays As Integer) As List(Of HistoricalDataPointChain)
            Return GetLastFullTradingDays(Symbol, t, NumberOfDays, Now)
        End Function

        Function GetLastFullTradingDays(Symbol As String, t As HistQuoteDataBaseRequest.EnumBarInterval, NumberOfDays As Integer, ending As Date) As List(Of HistoricalDataPointChain)
            Return GetLastFullTradingDays(Symbol, t, NumberOfDays, ending, True)
        End Function

        Function GetLastFullTradingDays(Symbol As String, t As HistQuoteDataBaseRequest.EnumBarInterval, NumberOfDays As Integer, ending As Date, AvoidWeekEnds As Boolean) As List(Of HistoricalDataPointChain)
            Dim r As New List(Of HistoricalDataPointChain)
            Dim historicalDate As New List(Of Date)
            Dim c As HistoricalDataPointChain
            Dim i As Integer
            Dim d As HistoricalQuoteDataRequest
            Dim CacheList As New List(Of Date)
            Do While r.Count < NumberOfDays
                i += 1
                d = GetOHLCHistQuoteDataRequest(Symbol, t, MarketMath.GetPreviousTradingDay(ending, i, AvoidWeekEnds))
                With d
                    .UseAutoTimeSpanForEndTime = False
                    .UseAutoTimeSpanForStartTime = False
                    .SaveChartToDisk = True
                    .AppendsQuoteData = True
                End With
                c = OHLC(d)
                If c.IsDataReady OrElse c.DataReturnedInvalid Then
                    'in some cases if the stock doesn't trade the Chart can return... 
                    'The ticks correctly but the begining is not morning.
                    'This code will prevent duplicating the same day which would 
                    'result in the wrong number of days. 
                    If Not c.IsFullTradingDay Then
                        GoTo EndLoop
                    End If
                    If Not CacheList.Contains(c.Data(0).Date) Then
                        r.Add(c)
                        CacheList.Add(c.Data(0).Date)
                    End If
                Else
                    'Avoid caching anyway. Otherwise we could have an issue when we might have the data after it caches it
                    r.Add(c)
                End If
EndLoop:
            Loop
            CacheList.Clear()

            If r.Any(Function(p) p.IsDataReady = False AndAlso Not p.IsFullTradingDay) Then
                r.Clear()
            Else
                r = r.OrderBy(Function(p) p.Data(0).Date).ToList
            End If
            Return r
        End Function

        Private Function GetATRPreviousTradingDay(e As AverageTrueRangeRequest) As AverageTrueRange Implements IAddInDataApplicationInterface.GetATRPreviousTradingDay
            Dim r As New AverageTrueRange
            Dim w = GetLastFullTradingDays(e.Symbol, e.Interval, e.PreviousDays, Now)
            If w.Count > 0 Then
                r = New AverageTrueRange(w, e.True_Range_Type, e.Interval)
            End If
            Return r
        End Function

        Public Overrides Function GetSystemStateReport() As SystemStateReport
            Dim report As New SystemStateReport("Quotes And Historical Data")
            Try
                Dim list = Master.DataManager.PoolOfQuotes.Items
                report.Add(New SystemStateReportItem("Quotes"))
                report.Items.Last.Add(New SystemStateReportItem("Total", list.Count))
                report.Items.Last.Add(New SystemStateReportItem("Ready", list.Where(Function(o As BaseAbstract) CType(o, Quote).IsDataReady).Count))
                report.Items.Last.Add(New SystemStateReportItem("Not Ready", list.Where(Function(o As BaseAbstract) Not CType(o, Quote).IsDataReady).Count))
                Dim sub1ListOfQuotes As New SystemStateReportItem("Full Quotes Report")
                list.ToList.ForEach(Sub(o As BaseAbstract)
                                        Dim qt As Quote = CType(o, Quote)
                                        sub1ListOfQuotes.Add(qt.GetSystemStateReportItem)
                                    End Sub)
                report.Items.Last.Add(sub1ListOfQuotes)

                list = Master.DataManager.PoolOfCharts.Items
                report.Add(New SystemStateReportItem("Chart"))
                report.Items.Last.Add(New SystemStateReportItem("Total", list.Count))
                report.Items.Last.Add(New SystemStateReportItem("Ready", list.Where(Function(o As BaseAbstract) CType(o, HistoricalDataPointChain).IsDataReady).Count))
                report.Items.Last.Add(New SystemStateReportItem("Not Ready", list.Where(Function(o As BaseAbstract) Not CType(o, HistoricalDataPointChain).IsDataReady).Count))
                report.Items.Last.Add(New SystemStateReportItem("Not Healthy", list.Where(Function(o As BaseAbstract) Not CType(o, HistoricalDataPointChain).IsHealthy).Count))
                Dim sub1ListOfCharts As New SystemStateReportItem("Full Chart Report")
                list.ToList.ForEach(Sub(o As BaseAbstract)
                                        Dim ch As HistoricalDataPointChain = CType(o, HistoricalDataPointChain)
                                        sub1ListOfCharts.Add(ch.GetSystemStateReportItem)
                                    End Sub)
                report.Items.Last.Add(sub1ListOfCharts)
            Catch ex As Exception
                report.Errors.Add("Unable to report state. This is most likely due to data collections changing while we gathered report. Please try again")
                report.Errors.Add(ex)
                report.Add(New SystemStateReportItem("Errors"))
                report.Items.Last.Add(New SystemStateReportItem("Problem", report.Errors.First.Problem))
                report.Items.Last.Add(New SystemStateReportItem("Problem", report.Errors.Last.Problem))
            End Try
            Return report
        End Function

        Public Overrides Function IHaveSystemStateReport() As Boolean
            Return True
        End Function


#End Region


#Region " Quote Synthesizer"

        Private Function CalculateNumberOfIntervalsPerSecond(ts As TimeSpan, tsperSecond As TimeSpan) As Decimal
            If ts.TotalSeconds = 0 Then
                Return 0
            Else
                Return tsperSecond.TotalSeconds / ts.TotalSeconds
            End If
        End Function

        Sub FlushQuote(Symbol As String)
            Dim qlist = Master.DataManager.PoolOfQuotes.Items.Where(Function(o As Quote) o IsNot Nothing AndAlso o.symbol = Symbol).ToList
            qlist.ForEach(Sub(q As BaseAbstract)
                              CType(q, Quote).MarkForRemoval()
                          End Sub)
        End Sub

        Sub SynthesizeQuote(h As HistoricalDataPointChain, q As Quote, CurrentTime As Date, ts As TimeSpan, z As EnumBidAskStyle, CustomSpread As Decimal, MaxBidAskSize As Integer, v As EnumQuoteVolatility, Seed As Single)
            If h.Data.Count = 0 Then Exit Sub
            Try
                Dim l = (From d As HistoricalDataPoint In h.Data.ToList
                         Where d IsNot Nothing AndAlso d.Date <= CurrentTime).ToList
                Dim sumVolume As ULong
                Try
                    sumVolume = l.Sum(Function(o As HistoricalDataPoint) o.Volume)
                Catch ex As Exception
                End Try
                Dim fb As HistoricalDataPoint = h.Data.First
                Dim lb As HistoricalDataPoint = l.LastOrDefault
                If lb Is Nothing OrElse fb Is Nothing Then
                    Exit Sub
                End If
                Dim tssecond As New TimeSpan(0, 0, CurrentTime.Second)
                Dim numberOfIntervalsPerSecond As Decimal = CalculateNumberOfIntervalsPerSecond(ts, tssecond)
                Seed += CurrentTime.Ticks
                With q
                    .askTime = CurrentTime
                    .bidTime = CurrentTime
                    .DateTime = CurrentTime
                    .totalVolume = sumVolume
                    .lastTrade = MarketMath.Round(New Decimal(Math.Max(Math.Min(lb.High, CalculateInvervalFactorValue(lb, numberOfIntervalsPerSecond, True, v, Seed, q)), lb.Low)), q.MinTick)

                    If MaxBidAskSize = 0 Then
                        .askSize = CLng(Math.Floor(GetRandomNumber(100, Math.Max(lb.Volume / 10, 100), Seed)))
                        .bidSize = CLng(Math.Floor(GetRandomNumber(100, Math.Max(lb.Volume / 10, 100), Seed + 300)))
                    Else
                        .askSize = CLng(Math.Floor(GetRandomNumber(0, MaxBidAskSize, Seed)))
                        .bidSize = CLng(Math.Floor(GetRandomNumber(0, MaxBidAskSize, Seed + 300)))
                    End If
                    .open = fb.Open
                    If .high = Nothing Then .high = .lastTrade
                    If .low = Nothing Then .low = .lastTrade
                    .high = Math.Max(.high, .lastTrade)
                    .low = Math.Min(.low, .lastTrade)
                    .prevClose = fb.Open
                    .IsDataReady = True
                End With

                Select Case z
                    Case EnumBidAskStyle.Auto_Generate
                        With q
                            .bid = CalculateBid(.lastTrade, Seed)
                            .ask = CalculateAsk(.lastTrade, Seed + 500)
                        End With
                    Case EnumBidAskStyle.No_Spread
                        With q
                            .bid = .lastTrade
                            .ask = .lastTrade
                        End With
                    Case EnumBidAskStyle.Spread_1_Tick
                        With q
                            .bid = .lastTrade - q.MinTick
                            .ask = .lastTrade + q.MinTick
                        End With
                    Case EnumBidAskStyle.Use_Custom_Spread
                        With q
                            .bid = .lastTrade - GetRandomNumber(0, CustomSpread / 2, Seed)
                            .ask = .lastTrade + GetRandomNumber(0, CustomSpread / 2, Seed + 500)
                        End With
                End Select
                q.bid = MarketMath.Round(New Decimal(Math.Min(lb.High, q.bid)), q.MinTick)
                q.ask = MarketMath.Round(New Decimal(Math.Max(lb.Low, q.ask)), q.MinTick)
            Catch ex As Exception
            End Try
            With q
                If .lowAsk = Nothing Then .lowAsk = .ask
                If .lowBid = Nothing Then .lowBid = .bid
                If .highAsk = Nothing Then .highAsk = .ask
                If .highBid = Nothing Then .highBid = .bid
                .highAsk = Math.Max(.highAsk, .ask)
                .lowAsk = Math.Min(.lowAsk, .ask)
                .highBid = Math.Max(.highBid, .bid)
                .lowBid = Math.Min(.lowBid, .bid)
            End With
        End Sub

        Function GetAllQuotes() As List(Of Quote)
            Return (From q As Quote In Master.DataManager.PoolOfQuotes.Items.ToList
                    Select q).ToList
        End Function

        Private Function CalculateInvervalFactorValue(h As HistoricalDataPoint, numberOfIntervalsPerSecond As Decimal,
                                                       isLast As Boolean, v As Integer, Seed As Single,
            q As Quote) As Decimal
            Dim listdp As List(Of Double)
            If h.IsBearish Then
                listdp = New List(Of Double) From {h.Open, h.High, h.Low, h.Close}
            Else
                listdp = New List(Of Double) From {h.Open, h.Low, h.High, h.Close}
            End If
            Dim toupperLimit As Integer = Convert.ToInt32(Math.Max(Math.Ceiling(numberOfIntervalsPerSecond * 3), 1))
            Dim tolowerLimit As Integer = toupperLimit - 1
            Return MarketMath.Round(New Decimal(listdp(tolowerLimit) + (listdp(toupperLimit) - listdp(tolowerLimit)) *
                                                Convert.ToDouble(Decimal.Subtract(numberOfIntervalsPerSecond * 3, tolowerLimit))), q.MinTick)
        End Function

        Private Function CalculateDeviationMax(lp As Decimal) As Decimal
            Dim factor() As Double = {0.03, 10}
            If lp > 70 Then factor = {0.05, 70}
            If lp > 150 Then factor = {0.07, 150}
            If lp > 450 Then factor = {0.4, 450}
            If lp > 900 Then factor = {1, 900}

            Return CType(Convert.ToDouble(lp) * factor(0) / factor(1), Decimal)
        End Function

        Private Function CalculateBid(p As Decimal, Seed As Double) As Decimal
            Return GetRandomNumber(p - CalculateDeviationMax(p), p, Seed)
        End Function

        Private Function CalculateAsk(p As Decimal, Seed As Double) As Decimal
            Return GetRandomNumber(p, p + CalculateDeviationMax(p), Seed)
        End Function

        Friend Shared Function GetRandomNumber(min As Decimal, max As Decimal) As Decimal
            Return GetRandomNumber(min, max, 0)
        End Function

        Friend Shared Function GetRandomNumber(min As Decimal, max As Decimal, Seed As Single) As Decimal
            If Seed = Nothing Then
                Randomize()
            Else
                Randomize(Seed)
            End If
            Dim f As Decimal = Math.Min(min, max)
            Dim u As Decimal = Math.Max(min, max)
            Return CType(Convert.ToSingle(u - f) * Rnd() + Convert.ToSingle(f), Decimal)
        End Function

        Function GetOptionChainStrikes(Symbol As String, ExpirationDate As Date) As List(Of OptionChain)
            Try
                If Not Master.PrimaryProvider.SupportsEquityOptions Then
                    Return New List(Of OptionChain)
                End If
                Dim ownerKey As String = Nothing
                Dim request As New OptionChainRequest
                If Master.PrimaryProvider.DoesNotSupportEquityWeeklyOptions Then
                    If ExpirationDate.ToShortDateString <> MarketMath.GetXWeekDayInMonth(ExpirationDate, DayOfWeek.Friday, 3).ToShortDateString Then
                        ExpirationDate = MarketMath.GetXWeekDayInMonth(ExpirationDate, DayOfWeek.Friday, 3)
                        If ExpirationDate < MarketMath.IntraDayEndTime(Today) Then
                            ExpirationDate = MarketMath.GetXWeekDayInMonth(MarketMath.GetFirstDayOfMonth(ExpirationDate).AddMonths(1), DayOfWeek.Friday, 3)
                        End If
                    End If
                End If
                If Not GetMaster.DataManager.PoolOfOptionChain.Items.Where(Function(p As OptionChain) request IsNot Nothing AndAlso p.IsMatch(Symbol, ExpirationDate)).Any Then
                    With request
                        .IsTempData = True
                        .DataOwnerKey = ownerKey
                        .SetExpiration(ExpirationDate)
                        .symbol = Symbol
                        .OptionType = OptionChainBase.EnumchainType.Option_Chain 'Option or Futures
                        .RequiresStrikesOnly = True
                    End With
                    GetMaster.DataManager.PoolOfOptionChainRequest.AddIfNotExist(request, ownerKey)
                End If
                Return GetMaster.DataManager.PoolOfOptionChain.Items.Where(Function(p As OptionChain) request IsNot Nothing AndAlso p.IsMatch(Symbol, ExpirationDate)).Cast(Of OptionChain).ToList
            Catch ex As Exception
                Return New List(Of OptionChain)
            End Try
        End Function

        Function GetOptionExpirationDates(Symbol As String) As List(Of OptionChainExpirationDate)
            Try
                Dim ownerKey As String = Nothing
                Dim request As New OptionChainExpirationDateRequest
                With request
                    .symbol = Symbol
                End With
                GetMaster.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.OptionExpiredatesRequest).AddIfNotExist(request, ownerKey)

                Return GetMaster.DataManager.PoolOfOptionExpiredates.Items.Where(Function(p As OptionChainExpirationDate) p IsNot Nothing AndAlso CommonShared.StringEquals(p.symbol, Symbol)).Cast(Of OptionChainExpirationDate).ToList
            Catch ex As Exception
                Return New List(Of OptionChainExpirationDate)
            End Try
        End Function

#End Region


#Region " Tick Data "
        Private _TickChains As List(Of TickChain)
        Private ReadOnly Property TickChains As List(Of TickChain)
            Get
                If _TickChains Is Nothing Then
                    _TickChains = New List(Of TickChain)
                End If
                Return _TickChains
            End Get
        End Property

        Function GetOrAddTickChain(e As TickRequest) As TickChain
            Return GetOrAddTickChain(e.Symbol, e.MaxTicks)
        End Function

        Function GetOrAddTickChain(Symbol As String, TotalTicks As Integer) As TickChain
            Dim t As TickChain = TickChains.FirstOrDefault(Function(o As TickChain) o IsNot Nothing AndAlso
                                                               o.Symbol.ToUpper = Symbol.ToUpper)
            If t Is Nothing Then
                TickChains.Add(New TickChain(Symbol))
                t = TickChains.FirstOrDefault(Function(o As TickChain) o IsNot Nothing AndAlso
                                                  o.Symbol.ToUpper = Symbol.ToUpper)
            End If
            t.MaxTicks = Math.Max(TotalTicks, t.MaxTicks)
            If t.Items.Count > t.MaxTicks AndAlso t.MaxTicks > 0 Then
                t.Items.RemoveRange(0, (t.Items.Count - t.MaxTicks))
            End If
            Return t
        End Function

        Function GetTicks(e As TickRequest) As List(Of Tick)
            Dim tc As TickChain = GetOrAddTickChain(e)
            Return tc.Items.Take(Math.Min(e.MaxTicks, tc.Items.Count)).ToList
        End Function

        Function HasTickChains() As Boolean
            Return _TickChains IsNot Nothing AndAlso _TickChains.Count > 0
        End Function

        Sub AppendTicks(e As IEnumerable(Of Quote))
            If HasTickChains() Then
                Dim symboldata = e.Select(Function(o As Quote) o.symbol)
                Dim symboldatacache = _TickChains.Select(Function(o As TickChain) o.Symbol)
                Dim stocksymbols As IEnumerable(Of String) = symboldata.Intersect(symboldatacache)
                If stocksymbols.Count > 0 Then
                    Dim quotes As IEnumerable(Of Quote) = e.Where(Function(o As Quote) stocksymbols.Contains(o.symbol))
                    For Each q As Quote In quotes
                        Dim tc As TickChain = GetOrAddTickChain(q.symbol, 0)
                        tc.Items.Add(New Tick(q, tc.Items.Last))
                    Next
                    quotes = Nothing
                End If
                stocksymbols = Nothing
                symboldata = Nothing
                symboldatacache = Nothing
            End If
        End Sub
#End Region


#Region " Quotes "
        Function GetQuoteOrAdd(symbol As String) As Quote
            Return Master.DataManager.GetQuoteOrAdd(New Quote(symbol))
        End Function
#End Region


#Region "Limit Order Books "
        Function GetLimitOrderBookOrAdd(symbol As String) As LimitOrderBook
            Return Master.DataManager.GetLimitOrderBookOrAdd(New LimitOrderBook(symbol))
        End Function
#End Region


#Region " Data Router "

        Function OHLC1(e As TriggerInput) As HistoricalDataPointChain
            Return OHLC(e.Symbol, e.Interval, e.Time_Span)
        End Function

        Private Function OHLC2(e As TriggerInput) As HistoricalDataPointChain Implements IAddInDataApplicationInterface.OHLC
            Return OHLC1(e)
        End Function

#End Region


#Region " Continuous Analysis Tasks "
        Private ContinuousAnalysisTask As New ConcurrentDictionary(Of String, Threading.Tasks.Task)


        Public Shared Sub RunContinuousAnalysis(e As ContinuousAnalysisRequest)
            While Not e.IsTimedOut AndAlso Not e.IsCancelled
                e.TimeStampActivityStart()

                Try
                    e.Processor.ProcessTask(e.Input)
                Catch ex As Exception
                End Try

                e.SleepIfNeed()
            End While
        End Sub


        Function ContinuousAnalysisStart(e As ContinuousAnalysisRequest) As GenericResponse(Of Boolean) Implements IAddInDataApplicationInterface.ContinuousAnalysisStart
            Dim r As New GenericResponse(Of Boolean)

            If ContinuousAnalysisExist(e) Then
                ContinuousAnalysisTimestampRequest(e)
                r.Errors.Add("Continuous Analysis Already exist " & e.Key)
            Else
                If ContinuousAnalysisTask.ContainsKey(e.Key) AndAlso
                  Not CType(ContinuousAnalysisTask(e.Key).AsyncState, ContinuousAnalysisRequest).Input.ContainsKey(e.StrategyID) Then
                    ContinuousAnalysisTimestampRequest(e)
                    Try
                        CType(ContinuousAnalysisTask(e.Key).AsyncState, ContinuousAnalysisRequest).Input.TryAdd(e.StrategyID, e.Input.FirstOrDefault().Value)
                    Catch
                    End Try
                Else

                    If Not ContinuousAnalysisTask.ContainsKey(e.Key) Then
                        e.TimeStampRequest()
                        ContinuousAnalysisTask.TryAdd(e.Key, Threading.Tasks.Task.Factory.StartNew(Sub() RunContinuousAnalysis(e), e))
                    End If
                End If
            End If

            r.Data = Not r.HasErrors
            Return r
        End Function

        Private Sub ContinuousAnalysisTimestampRequest(e As ContinuousAnalysisRequest)
            CType(ContinuousAnalysisTask(e.Key).AsyncState, ContinuousAnalysisRequest).TimeStampRequest()
        End Sub

        Function ContinuousAnalysisExist(e As ContinuousAnalysisKey) As Boolean
            If ContinuousAnalysisTask.ContainsKey(e.Key) Then
                Select Case ContinuousAnalysisTask(e.Key).Status
                    Case Threading.Tasks.TaskStatus.Created, Threading.Tasks.TaskStatus.Running,
                         Threading.Tasks.TaskStatus.WaitingToRun,
                         Threading.Tasks.TaskStatus.WaitingForActivation

                    Case Else
                        ContinuousAnalysisRemove(e)
                End Select
            End If
            Return ContinuousAnalysisTask.ContainsKey(e.Key) AndAlso
                   CType(ContinuousAnalysisTask(e.Key).AsyncState, ContinuousAnalysisRequest).Input.ContainsKey(e.StrategyID)
        End Function

        Function ContinuousAnalysisState(e As ContinuousAnalysisKey) As GenericResponse(Of ContinuousAnalysisState) Implements IAddInDataApplicationInterface.ContinuousAnalysisState
            Dim r As New GenericResponse(Of ContinuousAnalysisState)
            If ContinuousAnalysisExist(e) Then
                Dim req As ContinuousAnalysisRequest = CType(ContinuousAnalysisTask(e.Key).AsyncState, ContinuousAnalysisRequest)
                r.Data = req.Processor.State
                req.TimeStampRequest()
            Else
                r.Errors.Add("Continuous Analysis doesn't exist " & e.Key)
            End If
            Return r
        End Function

        Function ContinuousAnalysisRemove(e As ContinuousAnalysisKey) As GenericResponse(Of Boolean) Implements IAddInDataApplicationInterface.ContinuousAnalysisRemove
            Dim r As New GenericResponse(Of Boolean)
            Try
                CType(ContinuousAnalysisTask, IDictionary).Remove(e.Key)
            Catch ex As Exception
                r.Errors.Add("Continuous Analysis doesn't exist " & e.Key)
            End Try

            r.Data = Not r.HasErrors
            Return r
        End Function

        Function ContinuousAnalysisRemoveAll() As GenericResponse(Of Boolean) Implements IAddInDataApplicationInterface.ContinuousAnalysisRemoveAll
            Dim r As New GenericResponse(Of Boolean)
            Try
                ContinuousAnalysisTask.Clear()
            Catch ex As Exception
                r.AddError(ex)
            End Try

            r.Data = Not r.HasErrors
            Return r
        End Function
#End Region


#Region " Streaming Snapshots "
        Private _Level1StreamingSnapShots As New Dictionary(Of String, LimitedConcurrentQueue(Of Level1Quote))

        Default ReadOnly Property Level1StreamingSnapShot(Symbol As String) As LimitedConcurrentQueue(Of Level1Quote)
            Get
                If Not _Level1StreamingSnapShots.ContainsKey(Symbol) Then
                    _Level1StreamingSnapShots.Add(Symbol, New LimitedConcurrentQueue(Of Level1Quote))
                End If
                Return _Level1StreamingSnapShots(Symbol)
            End Get
        End Property

        Private _Level2StreamingSnapShots As New Dictionary(Of String, LimitedConcurrentQueue(Of LimitOrderBook))

        ReadOnly Property Level2StreamingSnapShot(Symbol As String) As LimitedConcurrentQueue(Of LimitOrderBook)
            Get
                If Not _Level2StreamingSnapShots.ContainsKey(Symbol) Then
                    _Level2StreamingSnapShots.Add(Symbol, New LimitedConcurrentQueue(Of LimitOrderBook))
                End If
                Return _Level2StreamingSnapShots(Symbol)
            End Get
        End Property

        Private Sub SnapShotLevel2StreamingData(Symbol As String, e As LimitOrderBook)
            Try
                If _Level2StreamingSnapShots(Symbol).IsTimedOut Then
                    _Level2StreamingSnapShots.Remove(Symbol)
                Else
                    If e.IsValid AndAlso e.HasDepthPopulated Then
                        With _Level2StreamingSnapShots(Symbol)
                            If .Count = 0 OrElse
                           (.FrequencyIsValid AndAlso
                           e.HasStreamingChanges(.Last)) Then
                                .AddAndPrune(CType(e.Copy, LimitOrderBook))
                            End If
                        End With
                    End If
                End If
            Catch
            End Try
        End Sub

        Private Sub SnapShotLevel1StreamingData(Symbol As String, e As Level1Quote)
            Try
                If Level1StreamingSnapShot(Symbol).IsTimedOut Then
                    _Level1StreamingSnapShots.Remove(Symbol)
                Else
                    If e.IsValid Then
                        With Level1StreamingSnapShot(Symbol)
                            If .Count = 0 OrElse
                           (Not e.IsTheSame(.Last)) Then
                                .AddAndPrune(e)
                            Else
                                .Last.Created = Now
                            End If
                        End With
                    End If
                End If
            Catch
            End Try
        End Sub

        Function GetLevel1StreamingSnapShot(e As Level1StreamingSnapShotRequest) As LimitedConcurrentQueue(Of Level1Quote) Implements IAddInDataApplicationInterface.GetLevel1StreamingSnapShot
            With Level1StreamingSnapShot(e.Symbol)
                .TimeStampRequest()
                .SetMaxPurgeTimeOut(e.PurgeTimeOut)
                .SetMaxQueueLimit(e.QueueLimit)
                .SetFrequency(e.Frequency)
            End With

            Return Level1StreamingSnapShot(e.Symbol)
        End Function

        Function GetLevel2StreamingSnapShot(e As Level2StreamingSnapShotRequest) As LimitedConcurrentQueue(Of LimitOrderBook) Implements IAddInDataApplicationInterface.GetLevel2StreamingSnapShot
            With Level2StreamingSnapShot(e.Symbol)
                .TimeStampRequest()
                .SetMaxPurgeTimeOut(e.PurgeTimeOut)
                .SetMaxQueueLimit(e.QueueLimit)
                .SetFrequency(e.Frequency)
            End With
            Return Level2StreamingSnapShot(e.Symbol)
        End Function

        Function HasAddLevel1StreamingSnapShots() As Boolean
            Return _Level1StreamingSnapShots IsNot Nothing AndAlso _Level1StreamingSnapShots.Count > 0
        End Function

        Function HasAddLevel2StreamingSnapShots() As Boolean
            Return _Level2StreamingSnapShots IsNot Nothing AndAlso _Level2StreamingSnapShots.Count > 0
        End Function

        Friend Sub SnapShotLevel1StreamingData()
            If HasAddLevel1StreamingSnapShots() Then
                _Level1StreamingSnapShots.ForEachReverse(Sub(kv As KeyValuePair(Of String, LimitedConcurrentQueue(Of Level1Quote)))
                                                             SnapShotLevel1StreamingData(kv.Key, New Level1Quote(GetQuoteOrAdd(kv.Key)))
                                                         End Sub)
            End If
        End Sub

        Friend Sub SnapShotLevel2StreamingData()
            If HasAddLevel2StreamingSnapShots() Then
                _Level2StreamingSnapShots.ForEachReverse(Sub(kv As KeyValuePair(Of String, LimitedConcurrentQueue(Of LimitOrderBook)))
                                                             SnapShotLevel2StreamingData(kv.Key, GetLimitOrderBookOrAdd(kv.Key))
                                                         End Sub)
            End If
        End Sub
#End Region

#Region " GoTo Module "
        Function GotoModule(e As InputBase) As MarketConditionStatus Implements IAddInDataApplicationInterface.GotoModule
            Return Master.Applications.Strategy.GotoModule(e)
        End Function

        Function GotoModuleByName(e As Order, ModuleName As String) As MarketConditionStatus Implements IAddInDataApplicationInterface.GotoModuleByName
            Return Master.Applications.Strategy.GotoModuleByName(e, ModuleName)
        End Function

        Function GotoModuleAdvanced(e As ModuleArgument) As MarketConditionStatus
            Return Master.Applications.Strategy.GotoModuleAdvanced(e)
        End Function

        Function GetPropertyExtensionOutputValue(e As PropertyExtensionInput) As GenericResponse(Of Double)
            Return Master.Applications.Strategy.GetPropertyExtensionOutputValue(e)
        End Function

        Public Function GetChildStrategyOutput(e As InputBase) As GenericResponse(Of OutputBase) Implements IAddInDataApplicationInterface.GetChildStrategyOutput
            Return Master.Applications.Strategy.GetChildStrategyOutput(e)
        End Function

        Function GetPropertyExtensionOutputSignal(e As PropertyExtensionInput) As GenericResponse(Of garleDor.Addin.SignalOutputItem.EnumSignalType)
            Return Master.Applications.Strategy.GetPropertyExtensionOutputSignal(e)
        End Function

#End Region

#Region " Data Activity "

        Private _DataActivity As ConcurrentDictionary(Of String, ConcurrentDictionary(Of String, String))

        Public ReadOnly Property DataActivity As ConcurrentDictionary(Of String, ConcurrentDictionary(Of String, String))
            Get
                If _DataActivity Is Nothing Then
                    _DataActivity = New ConcurrentDictionary(Of String, ConcurrentDictionary(Of String, String))
                End If
                Return _DataActivity
            End Get
        End Property

        Sub RecordDataActivity(e As DataActivity)
            If Not DataActivity.ContainsKey(e.ChannelNameID) Then
                DataActivity.TryAdd(e.ChannelNameID, New ConcurrentDictionary(Of String, String))
            End If
            e.PublishTo(DataActivity(e.ChannelNameID))
        End Sub

#End Region

        Public Enum EnumBidAskStyle As Integer
            No_Spread = 0
            Spread_1_Tick = 1
            Auto_Generate = 2
            Use_Custom_Spread = 3
        End Enum

        Public Enum EnumQuoteVolatility As Integer
            Orderly = 10
            Low = 25
            Medium = 50
            High = 75
            Erratic = 100
        End Enum

    End Class

End Namespace
