' Binds the chart's loaded bars to the price, volume and indicator series of the GSChart control,
' and reacts to view events from Charts by refetching or redrawing. DrawNewChart is the full
' redraw: ResetDateBarsToRedraw strips the tagged overlay graphs and output collections, DrawChart
' builds fresh data sources from ChartData.Data and recomputes the indicators, and the three
' viewports are then fitted. ResetChartData and Dispose detach those same sources, and Dispose
' also unhooks the pane sync events. syncCharts keeps the price, technical and volume panes on one
' x range, and the strategy collections are copied from the configuration dialog and round-tripped
' through XML.
#Region "Imports"

Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows.Threading
Imports System.Reactive
Imports System.Reactive.Linq
Imports System.Reactive.Subjects
Imports garleDor.Interfaces
Imports garleDor.Abstracts
Imports garleDor.Messages
Imports garleDor.Addin
Imports garleDor.Data
Imports garleDor.Core
Imports garleDor.Resources
Imports garleDor.Analytics.Profit
Imports garleDor.Tools
Imports garleDor.Enumerations
Imports garleDor.Core.CollectionsCore
Imports System.Windows
Imports garleDor.Messages.Extentions
Imports System.Windows.Media.Animation
Imports garleDor.Config.SecuredTokenConfig
Imports System.Windows.Input
Imports System.Reactive.Concurrency
Imports Microsoft.Research.DynamicDataDisplay.DataSources
Imports Microsoft.Research.DynamicDataDisplay
Imports Microsoft.Research.DynamicDataDisplay.Axes
Imports Microsoft.Research.DynamicDataDisplay.Charts
Imports System.Data.SqlServerCe
Imports garleDor.ExternalApi
Imports garleDor.Mailer
Imports garleDor.Interfaces.Rx
Imports garleDor.Core.Rx
Imports garleDor.Core.Navigation

#End Region

Partial Public Class GSChart
    Inherits System.Windows.Controls.UserControl

#Region " Fields "

    Private _Config As MasterApplication
    ''' <summary>
    ''' Set to LoadingChart while DrawChart runs and back to Not_Busy afterwards, even when drawing
    ''' throws, because the Try swallows the exception first; read and written through
    ''' CurrentWorkStatus.
    ''' </summary>
    Private _ChartWorkStatus As EnumChartWorkStatus

    ''' <summary>
    ''' These three options are copied from the configuration dialog's form in ReadChartOptions.
    ''' </summary>
    Private _LastPositionOptionSelected As Integer
    Private _CombineSignals As Boolean
    Private _UseChartInterval As Boolean
    ''' <summary>
    ''' The three LookedFor flags are cleared by DrawChart whenever it is given new data.
    ''' </summary>
    Private _LookedForOverlays As Boolean
    Private _LookedForSignals As Boolean
    ''' <summary>
    ''' These three sources are only ever cleared (by ResetChartData and Dispose); drawing itself
    ''' assigns PriceDS, PriceLineDS and VolumeDS.
    ''' </summary>
    Private _HistoricalVolumePoints As EnumerableDataSource(Of HistoricalDataPoint)
    Private _HistoricalDataPoints As EnumerableDataSource(Of HistoricalDataPoint)
    Private _HistoricalPriceLinePoints As EnumerableDataSource(Of HistoricalDataPoint)
    Private DisposedValue As Boolean ' To detect redundant calls
    Private _LookedForPriceLevels As Boolean

    Private _PriceLevelDataSources As Dictionary(Of String, EnumerableDataSource(Of PriceLevelOutputItem))
    Private _TechnicalDataSources As Dictionary(Of String, EnumerableDataSource(Of TechnicalOutputItem))
    Private _SignalDataSources As Dictionary(Of String, EnumerableDataSource(Of SignalOutputItem))
    Private _OrderDataSources As Dictionary(Of String, EnumerableDataSource(Of OrderList))
    Private _ProfitStudyDataSources As Dictionary(Of String, EnumerableDataSource(Of ProfitStudyItem))
    Private _PatternDataSources As Dictionary(Of String, EnumerableDataSource(Of CandleStickPatternOutputItem))

    ''' <summary>
    ''' ResetDateBarsToRedraw sets this to one year before now, and DrawNewChart then moves it one
    ''' hour earlier, so a reset at 10:00 leaves 09:00 one year back.
    ''' </summary>
    Private _HoldStartDateLastFetch As Date

#End Region

#Region "Events"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region " Sub/Friends "

    ''' <summary>
    ''' Picks one price series by chart type, candlestick markers or a price line, and clears the
    ''' other's source so only one is drawn; volume is always bound to the same points. Any
    ''' exception is swallowed, so a failed draw leaves partly bound series but still resets the
    ''' status.
    ''' </summary>
    Private Sub DrawChart(ByVal useNewData As Boolean)

        ' Without data nothing is drawn and the work status is not touched.
        If ChartData Is Nothing Then Exit Sub

        _ChartWorkStatus = EnumChartWorkStatus.LoadingChart

        Try

            Select Case Charts.MainChartType

                Case HistQuoteDataBaseRequest.EnumChartTypes.Candlestick

                    'Set the price data to the main series source.
                    PriceDS = New EnumerableDataSource(Of HistoricalDataPoint)(ChartData.Data)
                    MarkerPointsGraph1.DataSource = PriceDS
                    MarkerPointsGraph1.Visibility = If(PriceDS Is Nothing, Visibility.Hidden, Visibility.Visible)

                    MainChartPriceLine.DataSource = Nothing

                Case Else

                    'Set the price data to the main series source.
                    PriceLineDS = New EnumerableDataSource(Of HistoricalDataPoint)(ChartData.Data)
                    MainChartPriceLine.DataSource = PriceLineDS
                    MainChartPriceLine.Visibility = If(PriceLineDS Is Nothing, Visibility.Hidden, Visibility.Visible)

                    MarkerPointsGraph1.DataSource = Nothing

            End Select

            VolumeDS = New EnumerableDataSource(Of HistoricalDataPoint)(ChartData.Data)
            VolumeChart.DataSource = VolumeDS

            ' New data forces the indicator pass even when TechnicalOverlayEnabled is False, e.g.
            ' with no strategies loaded LoadTechnicalData still runs and clears the old
            ' indicators.
            If TechnicalOverlayEnabled() = True OrElse useNewData Then

                If useNewData Then
                    _LookedForOverlays = False
                    _LookedForSignals = False
                    _LookedForPriceLevels = False
                End If

                LoadTechnicalData()

            End If

        Catch ex As Exception
        End Try

        ' Reached after a swallowed exception too, so the chart never stays in LoadingChart.
        _ChartWorkStatus = EnumChartWorkStatus.Not_Busy

    End Sub


    ''' <summary>
    ''' Only path that resets before drawing, so overlays from the previous bars are removed before
    ''' DrawChart(True) adds new ones; FitToView then rescales each pane to its new content.
    ''' </summary>
    Friend Sub DrawNewChart()

        If ChartData Is Nothing Then Exit Sub

        ResetDateBarsToRedraw()

        DrawChart(True)

        Try

            ' Fitting can throw for an empty plotter; the error is dropped so the date hold below
            ' is still adjusted.
            MainChartPrice.Viewport.FitToView()
            MainChartTechnical.Viewport.FitToView()
            MainChartVolume.Viewport.FitToView()

        Catch ex As Exception
        End Try

        _HoldStartDateLastFetch = _HoldStartDateLastFetch.AddHours(-1)

    End Sub

    ''' <summary>
    ''' Exceptions thrown by PropertyChanged handlers are swallowed, so one failing listener does
    ''' not reach the caller.
    ''' </summary>
    Public Overridable Sub NotifyChange(ByVal propertyName As String)

        Try

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Runs when Charts releases its data; with ChartData set to Nothing, later DrawChart and
    ''' DrawNewChart calls exit at once until new data arrives.
    ''' </summary>
    Private Sub ResetChartData() Handles Charts.AfterReleaseAllChartData

        ResetDateBarsToRedraw()

        MarkerPointsGraph1.DataSource = Nothing
        VolumeChart.DataSource = Nothing
        MainChartPriceLine.DataSource = Nothing

        _HistoricalDataPoints = Nothing
        _HistoricalVolumePoints = Nothing
        _HistoricalPriceLinePoints = Nothing

        Me.ChartData = Nothing

    End Sub

    ''' <summary>
    ''' DisposedValue makes repeat calls no-ops; managed cleanup happens only when disposing is
    ''' True, yet the flag is set either way.
    ''' </summary>
    Protected Overloads Sub Dispose(ByVal disposing As Boolean)

        If Not DisposedValue Then

            If disposing Then

                ' Must run before Charts is disposed and set to Nothing below, because the
                ' subscription key is read from Charts.
                MasterHolder.GetMaster.Applications.Data.UnSubscribe(Charts.DataOwnerKey)

                ResetDateBarsToRedraw()
                TriggerMenu.Dispose()
                Charts.Dispose()
                _HistoricalDataPoints = Nothing
                _HistoricalPriceLinePoints = Nothing
                _HistoricalVolumePoints = Nothing

                ' The sync handlers are detached with False before the panes' children are
                ' cleared.
                SyncChartsEvent(MainChartPrice, False)
                SyncChartsEvent(MainChartVolume, False)
                SyncChartsEvent(MainChartTechnical, False)

                MainChartPrice.Children.Clear()
                MainChartVolume.Children.Clear()
                MainChartTechnical.Children.Clear()

                CursorCoordinateGraph1 = Nothing
                CursorCoordinateGraph2 = Nothing
                CursorCoordinateGraph3 = Nothing
                TriggerMenu = Nothing
                ChartData = Nothing
                Charts = Nothing
                _Config = Nothing

            End If

        End If

        DisposedValue = True

    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#Region "Private Sub's"

#Region "ChartViewManager Events"

    ''' <summary>
    ''' The new time span itself is not used here; the refetch reads the chart's current settings.
    ''' </summary>
    Private Sub Charts_OnChartTimeSpanChanged(timeSpan As HistQuoteDataBaseRequest.EnumBarTimeSpan) Handles Charts.OnChartTimeSpanChanged

        UpdateChartFromServer()

    End Sub

    ''' <summary>
    ''' Visibility is switched first so the series not in use is hidden before DrawNewChart rebinds
    ''' the sources.
    ''' </summary>
    Private Sub Charts_OnChartTypeChanged(chartType As HistQuoteDataBaseRequest.EnumChartTypes) Handles Charts.OnChartTypeChanged

        MainChartPriceLine.Visibility = If(chartType = HistQuoteDataBaseRequest.EnumChartTypes.Candlestick, Visibility.Hidden, Visibility.Visible)
        MarkerPointsGraph1.Visibility = If(chartType = HistQuoteDataBaseRequest.EnumChartTypes.Candlestick, Visibility.Visible, Visibility.Hidden)

        DrawNewChart()

    End Sub

    Private Sub Charts_OnConfigurationChanged() Handles Charts.OnConfigurationChanged

        RaiseEvent OnConfigurationChanged()

        ' Listeners always hear of the change, but the refetch is skipped while IsLoading is True.
        If IsLoading = False Then UpdateChartFromServer()

    End Sub

    Private Sub Charts_OnIntervalChange(chartInterval As HistQuoteDataBaseRequest.EnumBarInterval) Handles Charts.OnIntervalChange

        RaiseEvent OnIntervalChange(chartInterval)

        UpdateChartFromServer()

    End Sub

    Private Sub Charts_OnLoadChart() Handles Charts.OnLoadChart

        UpdateChartFromServer()

    End Sub

    Private Sub Charts_OnLoadConfiguration() Handles Charts.OnLoadConfiguration

        LoadNewTemplate()

    End Sub

#End Region

    ''' <summary>
    ''' Example: price 40, technical 55, volume 30 gives 55, so price and volume get MinWidth 55 and
    ''' technical, already at 55, keeps its own.
    ''' </summary>
    Private Sub YAxisPrice_SizeChanged(sender As Object, e As SizeChangedEventArgs)

        ' The volume axis width is part of the maximum too, and all three axes get the shared
        ' minimum. MinWidth only grows here, so all three panes keep their plot areas lined
        ' up.
        Dim newWidth = Math.Max(Math.Max(YAxisPrice.ActualWidth, YAxisTechnical.ActualWidth), YAxisVolume.ActualWidth)

        If newWidth > YAxisPrice.ActualWidth Then YAxisPrice.MinWidth = newWidth
        If newWidth > YAxisTechnical.ActualWidth Then YAxisTechnical.MinWidth = newWidth
        If newWidth > YAxisVolume.ActualWidth Then YAxisVolume.MinWidth = newWidth

    End Sub

    Private Sub SetHistoricalPricePoints(dataSource As EnumerableDataSource(Of HistoricalDataPoint))

        ' Each point is placed by its date converted through XAxisPrice, so bars line up with that
        ' axis's scale.
        dataSource.SetXMapping(AddressOf GetXDate)

    End Sub

#Region "Linking Charts"

    Private Sub MainChartPrice_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles MainChartPrice.MouseDown

        ' Marking the event handled stops the mouse-down on the price pane from bubbling to parent
        ' handlers.
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Copies the source pane's x start and width onto the target while keeping the target's
    ''' height; volume and technical panes are pinned to a y minimum of 0, the price pane keeps its
    ''' own. Example: source XMin 100, width 50 and a volume target with YMin 5, height 20 gives
    ''' (100, 0, 50, 20).
    ''' </summary>
    Public Sub syncCharts(ByVal s As ChartPlotter, ByVal t As ChartPlotter)

        Try

            ' Syncing a pane with itself would only rewrite its own range, so it returns early.
            If s Is t Then Exit Sub

            Dim oldRect = t.Visible
            Dim y As Decimal = oldRect.YMin

            If t Is MainChartVolume OrElse t Is MainChartTechnical Then
                y = 0
            End If

            Dim rect = New DataRect(s.Visible.XMin, Convert.ToDouble(y), s.Visible.Width, oldRect.Height)
            t.Visible = rect

            oldRect = Nothing

        Catch ex As Exception

        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Replaces the chart's collection with the result of Copy() for each item in the dialog's
    ''' collection, so the two collections no longer share items.
    ''' </summary>
    Private Sub LoadStrategy(tariOutputContainers As ObservableCollection(Of InputAndAddinReference), bariLoadingContainers As ObservableCollection(Of InputAndAddinReference))
        tariOutputContainers.Clear()
        Dim [interval] = Charts.Interval

        For Each ir In bariLoadingContainers
            tariOutputContainers.Add(ir.Copy())
        Next
    End Sub

    ''' <summary>
    ''' The four strategy groups are reloaded from the dialog in the same order as
    ''' ProcessTechnicalData later draws them, apart from patterns.
    ''' </summary>
    Private Sub ReadChartOptions(window As ChartConfigurationWindow)

        _CombineSignals = window.Form.CombineSignals
        _UseChartInterval = window.Form.UseChartInterval
        _LastPositionOptionSelected = window.Form.LastPositionOptionSelected

        LoadStrategy(StrategyPatterns, window.Form.StrategyPatterns)
        LoadStrategy(StrategySignals, window.Form.StrategySignals)
        LoadStrategy(StrategyTechnicals, window.Form.StrategyTechnicals)
        LoadStrategy(StrategyPriceLevels, window.Form.StrategyPriceLevels)

    End Sub

#Region "XML Serialization"

    ''' <summary>
    ''' An empty collection writes no child element at all; LoadStrategyLayout reads a missing
    ''' element back as an empty collection, so the round trip keeps emptiness.
    ''' </summary>
    Private Sub SaveStrategyLayout(CollectionName As XElement, FromCollection As ObservableCollection(Of InputAndAddinReference), ByVal CollectionItemName As String)
        If FromCollection.Count > 0 Then
            Dim NewCollection = SuperSubBaseAbstract.CreateNewByName(CollectionItemName)
            For Each item In FromCollection
                NewCollection.Add(item.Save())
            Next
            CollectionName.Add(NewCollection)
        End If
    End Sub

    Private Sub LoadStrategyLayout(CollectionName As XElement, IntoCollection As ObservableCollection(Of InputAndAddinReference), ByVal CollectionItemName As String)

        ' Cleared first, so a layout without this element leaves the collection empty rather than
        ' keeping earlier items.
        IntoCollection.Clear()

        If CollectionName.Element(CollectionItemName) IsNot Nothing Then
            For Each item In CollectionName.Element(CollectionItemName).Elements
                IntoCollection.Add(New InputAndAddinReference(item))
            Next
        End If
    End Sub

#End Region

#End Region

    Private Sub ResetDateBarsToRedraw()

        _HoldStartDateLastFetch = Now.AddYears(-1)

        Try

            ' Only LineGraph and ElementMarkerPointsGraph children tagged "garleDor" are
            ' removed. The base price, volume and cursor graphs stay.
            Dim ObjectsToRemove As IEnumerable(Of IPlotterElement) =
            From l As IPlotterElement
            In MainChartPrice.Children
            Where (TypeOf l Is LineGraph AndAlso DirectCast(l, LineGraph).Tag = "garleDor") OrElse
                  (TypeOf l Is ElementMarkerPointsGraph AndAlso DirectCast(l, ElementMarkerPointsGraph).Tag = "garleDor")

            ' The query is turned into a list before removing, so Children is not changed while
            ' the query is still enumerating it.
            ObjectsToRemove.ToList.ForEach(AddressOf RemoveObjectFromPlotter)

        Catch ex As Exception
        End Try

        ' The output collections are emptied after their graphs leave the plotter, so nothing
        ' plotted still points at cleared items.
        _ChartTechnicalOutputItem.Clear()
        _ChartSignalOutputItem.Clear()
        _ChartPatternOutputItem.Clear()

        _ChartPriceLevelOutputItem.Clear()
        _ChartOrders.Clear()
        _ChartProfitStudyItems.Clear()

    End Sub

    ''' <summary>
    ''' A new Subject is made on each call and ProcessTechnicalData subscribes to it; OnNext
    ''' delivers synchronously on the calling thread, so the indicators are drawn before this method
    ''' returns, and the value 0 is ignored.
    ''' </summary>
    Friend Sub LoadTechnicalData()

        Dim LoadingTechnical = New Subject(Of Integer)

        LoadingTechnical.Subscribe(AddressOf ProcessTechnicalData)

        LoadingTechnical.OnNext(0)

    End Sub

    ''' <summary>
    ''' Draws the chart's indicators: the legend is built anew, and each group (technicals, price
    ''' levels, signals, patterns) is computed and plotted.
    ''' </summary>
    Private Sub ProcessTechnicalData(value As Integer)
        ClearAllIndicators()
        LoadTechnicalOnChart(StrategyTechnicals)
        LoadTechnicalOnChart(StrategyPriceLevels)
        LoadTechnicalOnChart(StrategySignals)
        LoadTechnicalOnChart(StrategyPatterns)
    End Sub

    ''' <summary>
    ''' Whether a redraw recomputes the indicators: the chart has some, and the last computation
    ''' is over 30 seconds old (IsRedrawAllowed).
    ''' </summary>
    Private Function TechnicalOverlayEnabled() As Boolean
        ' With all four groups empty this returns False without consulting IsRedrawAllowed.
        If StrategyTechnicals.Count + StrategyPriceLevels.Count + StrategySignals.Count + StrategyPatterns.Count = 0 Then Return False
        Return IsRedrawAllowed()
    End Function

    ''' <summary>
    ''' Removes the indicator, order and profit-study graphs and the legend.
    ''' </summary>
    Private Sub ClearTechnicalData()
        ClearAllIndicators()
        ' Besides removing graphs, this also moves _HoldStartDateLastFetch back one year.
        ResetDateBarsToRedraw()
    End Sub

    Private Sub RemoveObjectFromPlotter(element As IPlotterElement)
        ' Used as the ForEach callback in ResetDateBarsToRedraw; only the price pane is touched.
        MainChartPrice.Children.Remove(element)
    End Sub

    ''' <summary>
    ''' The bar's place on the date axis.
    ''' </summary>
    Private Function GetXDate(point As HistoricalDataPoint) As Double
        Return XAxisPrice.ConvertToDouble(point.Date)
    End Function

    ''' <summary>
    ''' Applies a loaded configuration: the candle and volume colours and the menu label.
    ''' </summary>
    Private Sub LoadNewTemplate()
        LoadDefaultFillStrokeStyles()
        UpdateChartMenuLabelText()
    End Sub

    ''' <summary>
    ''' What the chart is busy with; the indicator dialog sets DiaologOpen while it is up.
    ''' </summary>
    Friend Property CurrentWorkStatus As EnumChartWorkStatus
        Get
            Return _ChartWorkStatus
        End Get
        Set(value As EnumChartWorkStatus)
            _ChartWorkStatus = value
        End Set
    End Property

#End Region

End Class
