' Restores and stores the chart's layout as XML, switches the chart to a new quote, binds the
' loaded bars to the price, line and volume data sources, and draws order and profit-study
' overlays on the price plotter. AddChart writes the outgoing chart's layout to a file, resets the
' chart settings for the new quote and requests data. The returned chain is held WithEvents, so
' its events reach the handlers here, which post each redraw to the control's dispatcher. Once all
' bars are in, OnChartDataLoaded draws the chart and LoadOverlays filters the selected account's
' orders to the chart's symbol and date span before both overlay loaders run. LoadLayout and
' SaveLayout read and write the same attribute keys, so a saved element restores the same
' settings.
#Region "Imports"
Imports garleDor.Data
Imports garleDor.Abstracts
Imports System.ServiceModel
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Reactive.Linq


Imports Microsoft.VisualBasic
Imports System.Xml.Linq
Imports System.Linq
Imports Microsoft.Research.DynamicDataDisplay.Charts.Navigation
Imports Microsoft.Research.DynamicDataDisplay.DataSources
Imports System.Collections.Generic
Imports Microsoft.Research.DynamicDataDisplay.Charts
Imports Microsoft.Research.DynamicDataDisplay
Imports Microsoft.Research.DynamicDataDisplay.PointMarkers
Imports System.ComponentModel.DataAnnotations
Imports System.Windows.Media
Imports garleDor.Interfaces
Imports System.Windows.Threading
Imports System.Xml
Imports System.Windows.Markup
Imports System.Windows.Controls.DataVisualization.Charting
Imports garleDor.Abstracts.MarketMath
Imports System.Data.SqlServerCe
Imports System.Data.Common
Imports System.Globalization.CultureInfo
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports Microsoft.Research.DynamicDataDisplay.Charts.Axes
Imports System.IO
Imports System.IO.Compression


#End Region

Partial Public Class GSChart
    Inherits UserControl

#Region "ILayout"

    ''' <summary>
    ''' Parses the text as an XML document and restores from its first node. Any parse or restore
    ''' error is swallowed, so bad text raises nothing to the caller.
    ''' </summary>
    Public Sub LoadLayout(ByVal e As String)
        Try
            Dim layoutDocument As XDocument = XDocument.Load(New StringReader(e))

            If layoutDocument IsNot Nothing Then
                LoadLayout(layoutDocument.FirstNode)
            End If

        Catch ex As Exception
        End Try

    End Sub

    Public Sub LoadLayout(ByVal e As XElement) Implements Interfaces.ILayout.LoadLayout
        With Me
            If e Is Nothing Then Exit Sub

            ' IsLoading stays True for the whole restore and is set back once it ends, whether it
            ' completes or fails.
            Me.IsLoading = True
            Try

            ' Chart settings come from the entry stored under the key "ChartCFG", the same key
            ' SaveLayout writes with SaveToByKey.
            Charts.LoadByKey(e, "ChartCFG")
            With Me
                ' The dates are stored as tick counts by SaveLayout. A missing attribute defaults
                ' to the current moment, so a layout without CustomDayDateStart starts its custom
                ' range now.
                _CustomDayDateStart = New Date(CLng(SuperSubBaseAbstract.LoadAttributeShared(e, "CustomDayDateStart", CStr(Now.Ticks))))
                _CustomDayDateEnd = New Date(CLng(SuperSubBaseAbstract.LoadAttributeShared(e, "CustomDayDateEnd", CStr(Now.Ticks))))
            End With

            ' Each default is the field's own current value, so a missing attribute leaves that
            ' setting as it was.
            _CombineSignals = CBool(SuperSubBaseAbstract.LoadAttributeShared(e, "CombineSignals", CStr(_CombineSignals)))
            _UseChartInterval = CBool(SuperSubBaseAbstract.LoadAttributeShared(e, "UseChartInterval", CStr(_UseChartInterval)))
            ' LastPosition becomes Nothing when the attribute is absent, and the option index
            ' becomes 0.
            _LastPosition = SuperSubBaseAbstract.LoadAttributeShared(e, "LastPosition", Nothing)
            _LastPositionOptionSelected = CInt(SuperSubBaseAbstract.LoadAttributeShared(e, "LastPositionOptionSelected", CStr(0)))
            ' Each strategy collection is read under its property name, the same name SaveLayout
            ' writes. Renaming a property means layouts saved under the old name are no longer
            ' read.
            LoadStrategyLayout(e, StrategySignals, NameOf(StrategySignals))
            LoadStrategyLayout(e, StrategyTechnicals, NameOf(StrategyTechnicals))
            LoadStrategyLayout(e, StrategyPatterns, NameOf(StrategyPatterns))
            LoadStrategyLayout(e, StrategyPriceLevels, NameOf(StrategyPriceLevels))

            Finally
                Me.IsLoading = False
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Builds a new element for this control and fills it through SaveLayout. SaveToSettings writes
    ''' its text to the symbol's file.
    ''' </summary>
    Public Function Save() As System.Xml.Linq.XElement
        Dim e As XElement = SuperSubBaseAbstract.CreateNewXElement(Me)
        SaveLayout(e)
        Return e
    End Function

    Public Sub SaveLayout(e As XElement) Implements Interfaces.ILayout.SaveLayout
        With Me
            Charts.SaveToByKey(e, "ChartCFG")
            SaveStrategyLayout(e, StrategySignals, NameOf(StrategySignals))
            SaveStrategyLayout(e, StrategyTechnicals, NameOf(StrategyTechnicals))
            SaveStrategyLayout(e, StrategyPatterns, NameOf(StrategyPatterns))
            SaveStrategyLayout(e, StrategyPriceLevels, NameOf(StrategyPriceLevels))
            SuperSubBaseAbstract.SaveAttributeShared(e, "LastPositionOptionSelected", CStr(_LastPositionOptionSelected))
            SuperSubBaseAbstract.SaveAttributeShared(e, "LastPosition", _LastPosition)
            SuperSubBaseAbstract.SaveAttributeShared(e, "CombineSignals", CStr(_CombineSignals))
            SuperSubBaseAbstract.SaveAttributeShared(e, "UseChartInterval", CStr(_UseChartInterval))
            ' Ticks are written as text so that LoadLayout's CLng and New Date give back exactly
            ' the same date and time.
            SuperSubBaseAbstract.SaveAttributeShared(e, "CustomDayDateStart", CStr(_CustomDayDateStart.Ticks))
            SuperSubBaseAbstract.SaveAttributeShared(e, "CustomDayDateEnd", CStr(_CustomDayDateEnd.Ticks))
        End With

    End Sub

#End Region

    ''' <summary>
    ''' Assigning a new chain in AddChart moves the Handles subscriptions from the old chain to the
    ''' new one. Only the current chain's AfterQuoteAppended, AfterQuoteUpdated and UpdateComplete
    ''' events reach the handlers below.
    ''' </summary>
    Private WithEvents ChartData As Data.HistoricalDataPointChain

    ''' <summary>
    ''' Collects the selected account's orders for this chart's symbol and bar span and hands them
    ''' to both overlay loaders. Each guard stops early when overlays are off, there are no bars or
    ''' no account is selected.
    ''' </summary>
    Private Sub LoadOverlays()
        With Me
            ' The collection is cleared before the guards, so an early exit leaves no orders from
            ' a previous symbol in it.
            _ChartOrders.Clear()
            If Not AutoLoadOrderOverlaysWithTehcnicals Then
                Exit Sub
            ElseIf Not (Me.ShowBuySellsOrders OrElse Me.ShowProfitIndicatorOrders) Then
                Exit Sub
            ElseIf ChartData.Data.Any = False Then
                Exit Sub
            ElseIf Me.SelectedAccount Is Nothing Then
                Exit Sub
            End If

            Dim s As String = ChartData.Symbol
            If s = Nothing Then Exit Sub
            ' The span runs from the first bar's date to the last bar's date as stored. An order
            ' is kept only when its TimeFrame lies inside it, ends included. For example, bars
            ' from Monday to Friday keep a Wednesday order and drop one from the next Monday.
            Dim t As DateTime = ChartData.Data.FirstOrDefault.Date
            Dim u As DateTime = ChartData.Data.LastOrDefault.Date
            ' The query is lazy. Its filter runs again each time an overlay loader enumerates it,
            ' over the list GetOrderList returned.
            Dim q = Master.Applications.Order.GetOrderList(Me.SelectedAccount.accountID).Where(Function(o As OrderList) As Boolean
                                                                                                   If o.accountname <> SelectedAccount.accountName Then Return False
                                                                                                   If o.sym <> s Then Return False
                                                                                                   If Not (o.TimeFrame >= t AndAlso o.TimeFrame <= u) Then Return False
                                                                                                   Return True
                                                                                               End Function)


            ' Both loaders narrow the orders to executed ones themselves, so they receive the same
            ' unfiltered query.
            LoadOrdersOverlay(q)
            LoadProfitStudyOverlay(q, ChartData.Data)

        End With
    End Sub

    ''' <summary>
    ''' Shows the executed orders as markers on the price plotter, reusing one graph tagged
    ''' "ORDERS". The _LoadingOrdersOverlay flag makes a call that arrives during a load return at
    ''' once.
    ''' </summary>
    Friend Sub LoadOrdersOverlay(ByVal x As IEnumerable(Of OrderList))
        If Not SupportsOrderMenu Then Exit Sub ' - single symbol chart can't display multiple symbol orders, they need to open mutlisymbolchart

        With Me

            If _LoadingOrdersOverlay = True Then Exit Sub
            _LoadingOrdersOverlay = True

            Try
                Dim ChartOrderOverlayName As String = "ORDERS"

                _ChartOrders.Clear()
                ' Only orders with an executed price above 0 are drawn. For example, five orders
                ' of which two have price 0 give three markers.
                Dim q As List(Of OrderList) = (From o As OrderList In x Where o.executedPrice > 0).ToList

                ' Exit Sub here skips the reset after the Try, so the flag is cleared first.
                ' Otherwise every later call would stop at the guard.
                If q.Count = 0 OrElse Not Charts.ShowBuySellsOrders Then
                    _LoadingOrdersOverlay = False
                    Exit Sub
                End If

                ' The graph is found by type and Uid, so repeated loads reuse one graph instead of
                ' stacking new ones on the plotter.
                Dim eg As Microsoft.Research.DynamicDataDisplay.ElementMarkerPointsGraph = Me.MainChartPrice.Children.FirstOrDefault(Function(g As IPlotterElement) As Boolean
                                                                                                                                         If Not TypeOf g Is Microsoft.Research.DynamicDataDisplay.ElementMarkerPointsGraph Then Return False
                                                                                                                                         If g.Uid <> ChartOrderOverlayName Then Return False
                                                                                                                                         Return True
                                                                                                                                     End Function)
                If eg Is Nothing Then
                    eg = New Microsoft.Research.DynamicDataDisplay.ElementMarkerPointsGraph
                    eg.Marker = New ChartOrderMarker
                    eg.Tag = "garleDor"
                    eg.Uid = ChartOrderOverlayName
                    Me.MainChartPrice.Children.Add(eg)
                End If
                If Not eg Is Nothing Then
                    ' The data source is kept in ChartOrders under the overlay name, and the graph
                    ' reads that same object.
                    Me.ChartOrders(ChartOrderOverlayName) = New EnumerableDataSource(Of OrderList)(q)
                    With eg
                        .DataSource = Me.ChartOrders(ChartOrderOverlayName)
                    End With

                    ' The menu check follows the graph's current visibility, so an overlay the
                    ' user hid stays hidden and unchecked after a reload.
                    Call Me.CreateViewOverlaysMenus(ChartOrderOverlayName, "Order Entry / Exit Points", New Pen(New SolidColorBrush(Colors.BlueViolet), 10), eg.Visibility = Visibility.Visible)
                End If

            Catch ex As Exception

            End Try
            ' Reached after a normal end or a swallowed exception, so the guard is released either
            ' way.
            _LoadingOrdersOverlay = False

        End With
    End Sub

    ''' <summary>
    ''' Builds one profit-study marker per executed entry order that ProfitStudyItem accepts, using
    ''' the chart's bars. It reuses a graph tagged "ProfitStudy" and is guarded against re-entry
    ''' like the orders overlay.
    ''' </summary>
    Friend Sub LoadProfitStudyOverlay(ByVal x As IEnumerable(Of OrderList), ByVal h As IEnumerable(Of HistoricalDataPoint))
        If Not SupportsOrderMenu Then Exit Sub ' - single symbol chart can't display multiple symbol orders, they need to open mutlisymbolchart

        With Me
            If _LoadingProfitStudyOverlay = True Then Exit Sub
            _LoadingProfitStudyOverlay = True

            Try
                Dim PatternOverlayName As String = "ProfitStudy"
                _ChartProfitStudyItems.Clear()

                Dim total As List(Of OrderList) = (From o As OrderList In x Where o.executedPrice > 0).ToList
                ' The flag is cleared before Exit Sub because the reset at the end of the method
                ' is skipped by this exit.
                If total.Count = 0 OrElse Not Charts.ShowProfitIndicatorOrders Then _LoadingProfitStudyOverlay = False : Exit Sub

                Dim eg As Microsoft.Research.DynamicDataDisplay.ElementMarkerPointsGraph = Me.MainChartPrice.Children.FirstOrDefault(Function(g As IPlotterElement) As Boolean
                                                                                                                                         If TypeOf g IsNot Microsoft.Research.DynamicDataDisplay.ElementMarkerPointsGraph Then Return False
                                                                                                                                         If g.Uid <> PatternOverlayName Then Return False
                                                                                                                                         Return True
                                                                                                                                     End Function)

                If eg Is Nothing Then
                    eg = New Microsoft.Research.DynamicDataDisplay.ElementMarkerPointsGraph
                    eg.Marker = New GSChartProfitStudyMarker
                    eg.Tag = "garleDor"
                    eg.Uid = PatternOverlayName
                    Me.MainChartPrice.Children.Add(eg)
                End If
                If eg IsNot Nothing Then
                    Try

                        Dim li As New List(Of ProfitStudyItem)

                        ' Only entry orders start a study. All executed orders (total) are passed
                        ' to each check and item, along with the bars.
                        Dim q As List(Of OrderList) = total.Where(Function(u As OrderList) (u IsNot Nothing) AndAlso u.IsEnteringTrade).ToList  ' - we may not just want to use only entry position orders?

                        For Each o As OrderList In q
                            ' An order whose check or construction throws is left out, and the
                            ' remaining studies are still shown.
                            Try
                                If ProfitStudyItem.CanDisplayProfitStudy(o, total) Then
                                    li.Add(New ProfitStudyItem(o, total, h))
                                End If
                            Catch
                            End Try
                        Next

                        ' The item list is stored under the overlay name and bound to the graph,
                        ' replacing the previous studies.
                        Me.ChartProfitStudyItems(PatternOverlayName) = New EnumerableDataSource(Of ProfitStudyItem)(li)
                        With eg
                            .DataSource = Me.ChartProfitStudyItems(PatternOverlayName)
                        End With

                        Call Me.CreateViewOverlaysMenus(PatternOverlayName, "Order Profit Studies", New Pen(New SolidColorBrush(Colors.LightCyan), 10), eg.Visibility = Visibility.Visible)


                    Catch ex As Exception

                    End Try
                End If

            Catch ex As Exception

            End Try

        End With
        ' This reset follows both Try blocks, so it runs after a normal end or a swallowed
        ' exception.
        _LoadingProfitStudyOverlay = False
    End Sub

    Public Sub FitToView()
        Me.MainChartPrice.FitToView()
    End Sub

    ''' <summary>
    ''' A check item under the Orders menu, drawn in the pen's brush, that shows or hides the
    ''' overlay graph whose Uid is the name. It is made once per overlay; later calls set its
    ''' check to the graph's visibility.
    ''' </summary>
    Private Sub CreateViewOverlaysMenus(name As String, title As String, p As Pen, visible As Boolean)
        ' Finds an existing check box under the Orders menu whose Tag equals the overlay name. The
        ' lookup skips items whose content is not a check box.
        Dim chk As CheckBox = MenuOrders.Items.OfType(Of MenuItemExtended).Select(Function(m) TryCast(m.Content, CheckBox)).FirstOrDefault(Function(c) c IsNot Nothing AndAlso CStr(c.Tag) = name)
        If chk Is Nothing Then
            chk = New CheckBox With {.Content = title, .Tag = name, .Foreground = p.Brush}
            AddHandler chk.Checked, AddressOf OverlayMenuChecked
            AddHandler chk.Unchecked, AddressOf OverlayMenuChecked
            ' The tag matches no branch of the menu's click handler.
            MenuOrders.Add(New MenuItemExtended(chk, "NOTHING.Nothing"))
        End If
        ' Setting IsChecked raises Checked or Unchecked only when the value changes.
        ' OverlayMenuChecked then sets each graph to the visibility it already has.
        chk.IsChecked = visible
    End Sub

    Private Sub OverlayMenuChecked(sender As Object, e As RoutedEventArgs)
        Dim chk As CheckBox = CType(sender, CheckBox)
        ' Every plotter child with a matching Uid is switched. A null IsChecked counts as
        ' unchecked and hides the graph.
        For Each g In MainChartPrice.Children.OfType(Of FrameworkElement).Where(Function(u) u.Uid = CStr(chk.Tag))
            g.Visibility = If(chk.IsChecked, Visibility.Visible, Visibility.Hidden)
        Next
    End Sub

    ''' <summary>
    ''' Without forcing, selecting the quote the chart already shows does nothing.
    ''' </summary>
    Friend Sub AddChart(ByVal q As Quote)
        AddChart(q, False)
    End Sub

    Friend Sub AddChart(ByVal q As Quote, ByVal ForceReload As Boolean)
        ' NOTE:  If the same symbol if selected we should not remove all the current data we have alreday
        If q Is Nothing OrElse q.symbol = Nothing Then Exit Sub
        If Charts.Quote IsNot Nothing Then
            If ForceReload = False AndAlso Charts.Quote.IsTheSame(q) Then
                ' no need to save and remove settings ect....
                Exit Sub
            End If  ' else {actually load it as a new quote}......
        End If
        ' Charts.Quote is still the outgoing quote at this point, so the old chart's layout is
        ' saved before it is replaced.
        SaveToSettings() ' or do this when you unload a chart instead!

        ' HERE IS WHERE WE SET TO CHANGE QUOTES
        Me.SymbolLabel.Text = GetDisplayName(q)
        Me.SymbolLabelDescription.Text = q.companyName

        ' _QuoteChanged is True only when there was a previous quote and it differs. A forced
        ' reload of the same symbol leaves it False.
        _QuoteChanged = False
        If Charts.Quote IsNot Nothing Then
            _QuoteChanged = Not Charts.Quote.IsTheSame(q)
        End If
        With Me

            .YAxisPrice.MinWidth = Nothing
            .YAxisTechnical.MinWidth = Nothing

            ' The old bindings and bar data are dropped before the new request, so no stale bars
            ' stay bound while the new ones load.
            Me.DataContext = Nothing
            Charts.ReleaseAllChartData()
            Charts.Quote = q.Copy
            ' The chart's key follows its symbol, interval and times; a loaded layout brings the
            ' key it was saved with.
            Charts.ID = Nothing
            Charts.MarkedForRemoval = False
            ' The end time defaults to the current Eastern time. Custom intraday dates then
            ' replace both ends with the trading-day bounds of the stored custom dates.
            Charts.EndTime = TimeEST()
            If Charts.Time_Span = HistQuoteDataBaseRequest.EnumBarTimeSpan.CustomDates_Intraday Then
                ' if custom dates we need to chnage yscale
                Charts.StartTime = MarketMath.IntraDayStartTime(_CustomDayDateStart)
                Charts.EndTime = MarketMath.IntraDayEndTime(_CustomDayDateEnd)
            End If

            ' The spans give these flags. Live charting has an automatic start, an end fixed at
            ' now, and appending. Custom intraday fixes both ends and does not append. Any other
            ' span uses automatic start and end.
            Charts.UseAutoTimeSpanForStartTime = (Charts.Time_Span <> HistQuoteDataBaseRequest.EnumBarTimeSpan.CustomDates_Intraday)
            Charts.UseAutoTimeSpanForEndTime = (Charts.Time_Span <> HistQuoteDataBaseRequest.EnumBarTimeSpan.LiveCharting) AndAlso (Charts.Time_Span <> HistQuoteDataBaseRequest.EnumBarTimeSpan.CustomDates_Intraday)

            Charts.AppendsQuoteData = (Charts.Time_Span = HistQuoteDataBaseRequest.EnumBarTimeSpan.LiveCharting) AndAlso IsWeekday()

            ' NOTE:  THIS IS WHAT ACTUALLY CAUSING IT TO RElOAD
            Charts.ProcessQuoteRequest = Charts.AppendsQuoteData

            ' The request receives a copy of the settings. Assigning the result rewires the
            ' WithEvents handlers to the new chain.
            Me.ChartData = GetMaster.Applications.Data.GetChartData(Me.Charts.Copy)

            ' A chain that is already ready is drawn right away, through the same handler the
            ' UpdateComplete event uses.
            If .ChartData.IsDataReady Then
                .UpdateComplete()
            End If
        End With
    End Sub

#Region "Data"

    ''' <summary>
    ''' Setting this binds volume as the bar height, with a fill chosen by the bar's net change and
    ''' a window-coloured stroke.
    ''' </summary>
    Public Property VolumeDS As EnumerableDataSource(Of HistoricalDataPoint)
        Get
            Return _HistoricalVolumePoints
        End Get
        Set(ByVal x As EnumerableDataSource(Of HistoricalDataPoint))
            SetHistoricalPricePoints(x)
            x.SetYMapping(Function(k) k.Volume)
            ' For example, volume 1200 with net -0.5 fills with the down colour, while volume 0
            ' gets the volume colour whatever the net.
            x.AddMapping(BarChart.FillProperty, Function(k) GetPositiveNegativeDayBrush(k.Volume, k.Price_Net(True)))
            x.AddMapping(BarChart.StrokeProperty, Function(k) SystemColors.WindowBrush)
            _HistoricalVolumePoints = x
            NotifyChange(NameOf(VolumeDS))
        End Set
    End Property

    ''' <summary>
    ''' Nothing may be assigned. It is stored and announced without any mappings.
    ''' </summary>
    Public Property PriceDS As EnumerableDataSource(Of HistoricalDataPoint)
        Get
            Return _HistoricalDataPoints
        End Get
        Set(ByVal x As EnumerableDataSource(Of HistoricalDataPoint))

            If x IsNot Nothing Then
                SetHistoricalPricePoints(x)
                x.SetYMapping(Function(k) k.Close)
                ' Close is the Y value, and the candle marker reads open, high and low through
                ' these extra mappings.
                x.AddMapping(PointMarkers.CandleStickPointMarker.OpenProperty, Function(k) k.Open)
                x.AddMapping(PointMarkers.CandleStickPointMarker.HighProperty, Function(k) k.High)
                x.AddMapping(PointMarkers.CandleStickPointMarker.LowProperty, Function(k) k.Low)
            End If

            _HistoricalDataPoints = x
            NotifyChange(NameOf(PriceDS))

        End Set
    End Property

    ''' <summary>
    ''' The line follows the value the main chart type names, with close for both Candle and Line. A
    ''' chart type not listed gets no Y mapping here.
    ''' </summary>
    Public Property PriceLineDS As EnumerableDataSource(Of HistoricalDataPoint)
        Get
            Return _HistoricalPriceLinePoints
        End Get
        Set(ByVal x As EnumerableDataSource(Of HistoricalDataPoint))
            If x IsNot Nothing Then
                SetHistoricalPricePoints(x)
                Select Case Charts.MainChartType
                    Case HistQuoteDataBaseRequest.EnumChartTypes.Candle
                        x.SetYMapping(Function(k) k.Close)
                    Case HistQuoteDataBaseRequest.EnumChartTypes.Line
                        x.SetYMapping(Function(k) k.Close)
                    Case HistQuoteDataBaseRequest.EnumChartTypes.High
                        x.SetYMapping(Function(k) k.High)
                    Case HistQuoteDataBaseRequest.EnumChartTypes.Low
                        x.SetYMapping(Function(k) k.Low)
                    Case HistQuoteDataBaseRequest.EnumChartTypes.Open
                        x.SetYMapping(Function(k) k.Open)
                End Select

            End If

            _HistoricalPriceLinePoints = x
            NotifyChange(NameOf(PriceLineDS))

        End Set
    End Property

    ''' <summary>
    ''' Normalises interval and span, then reloads the current quote with forcing, so the same-quote
    ''' check in AddChart does not skip it.
    ''' </summary>
    Private Sub UpdateChartFromServer()
        Charts.NormalizeIntervalAndTimeSpan()

        Me.AddChart(Charts.Quote, True)
    End Sub

#End Region

#Region "Data"

    Private Function IsWeekday() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' One handler serves bar appends and three setting changes. Any argument that is not a Quote
    ''' reaches the redraw as Nothing.
    ''' </summary>
    Private Sub OnHistDataSentLocal(q As Object) Handles ChartData.AfterQuoteAppended, Charts.OnChartTimeSpanChanged, Charts.OnChartTypeChanged, Charts.OnIntervalChange
        If ShutDownCalled() OrElse Not IsWeekday() Then Exit Sub
        ' The redraw is queued on the control's dispatcher at DataBind priority rather than run
        ' inside the event.
        Dispatcher.BeginInvoke(New Action(Of Quote)(AddressOf OnLastHistDataSent), DispatcherPriority.DataBind, TryCast(q, Quote))
    End Sub


    Private Sub OnNewDataSentLocal(q As Quote) Handles ChartData.AfterQuoteUpdated
        If ShutDownCalled() OrElse Not IsWeekday() Then Exit Sub
        Dispatcher.BeginInvoke(New Action(Of Quote)(AddressOf OnLastNewDataSent), DispatcherPriority.DataBind, q)
    End Sub

    Private Sub UpdateComplete() Handles ChartData.UpdateComplete
        If ShutDownCalled() Then Exit Sub
        ' Queued at the dispatcher's default priority. The draw runs later, after this event
        ' returns.
        Dispatcher.BeginInvoke(New Action(AddressOf OnChartDataLoaded))
    End Sub

    ''' <summary>
    ''' True once the chart is disposed: the data events posted before then draw nothing.
    ''' </summary>
    Private Function ShutDownCalled() As Boolean
        Return DisposedValue OrElse Charts Is Nothing
    End Function

    ''' <summary>
    ''' The requested bars are all in: the chart is drawn anew with its indicators, the account's
    ''' orders and the menu label.
    ''' </summary>
    Private Sub OnChartDataLoaded()
        ' Checked again because the chart can be disposed between posting and running.
        If ShutDownCalled() Then Exit Sub
        DrawNewChart()
        LoadAccountOrders()
        UpdateChartMenuLabelText()
    End Sub

    ''' <summary>
    ''' A bar was appended (q) or a chart setting changed (q is Nothing): the chart is redrawn from
    ''' its data.
    ''' </summary>
    Private Sub OnLastHistDataSent(q As Quote)
        If ShutDownCalled() Then Exit Sub
        DrawChart(False)
    End Sub

    ''' <summary>
    ''' The last bar took a new quote: the chart is redrawn from its data.
    ''' </summary>
    Private Sub OnLastNewDataSent(q As Quote)
        If ShutDownCalled() Then Exit Sub
        DrawChart(False)
    End Sub

    ''' <summary>
    ''' Shows the selected account's orders on the chart once there is chart data.
    ''' </summary>
    Private Sub LoadAccountOrders()
        If ChartData IsNot Nothing Then LoadOverlays()
    End Sub

    ''' <summary>
    ''' Writes the chart's layout as the user's saved chart of its symbol (Config folder,
    ''' "SYMBOL.ids_GSChart"), which "Load Charts..." lists. A chart without a symbol writes nothing.
    ''' </summary>
    Private Sub SaveToSettings()
        If Charts.Quote Is Nothing OrElse Charts.Quote.symbol = Nothing Then Exit Sub
        Try
            Dim folder As String = Master.Applications.IO.GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.Config)
            ' The file is named after the symbol, for example "ABC.ids_GSChart" in the Config
            ' folder. Save builds a fresh element each time, so the file is rewritten whole, and
            ' any write error is swallowed.
            File.WriteAllText(folder & Charts.Quote.symbol & ".ids_GSChart", Save.ToString)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The volume bar's fill: the up colour after a rise (net above 0), the down colour after a
    ''' fall, the volume colour for an unchanged bar or one without volume.
    ''' </summary>
    Private Function GetPositiveNegativeDayBrush(volume As Long, net As Double) As Brush
        ' For example, volume 500 with net 1.25 gives the up colour, and net 0 gives the volume
        ' colour.
        If volume = 0 OrElse net = 0 Then Return Config.VolumeBarColor
        Return If(net > 0, Config.CandleUpColor, Config.CandleDownColor)
    End Function

#End Region

End Class
