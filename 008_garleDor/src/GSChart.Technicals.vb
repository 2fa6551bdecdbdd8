' Loads the results of technical add-ins onto the main price chart: indicator lines, price levels,
' signals and candlestick patterns. It keeps one graph per output, keyed by the item's GUID plus
' an ordinal. LoadTechnicalOnChart points each item's input at the current chart, asks the add-in
' for data, then either creates a graph or finds the existing one by Uid and replaces its data
' source through the keyed properties below. Those properties attach the date-to-axis X mapping
' (GetChartXValue) and the Y and marker mappings whenever a source is stored, so sources must be
' assigned through them and not written into the backing dictionaries. With combined signals, all
' signal outputs are reduced by GetListCount to the points every signal add-in shares.
Imports Microsoft.Research.DynamicDataDisplay.PointMarkers
Imports Microsoft.Research.DynamicDataDisplay
Imports Microsoft.Research.DynamicDataDisplay.DataSources
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Controls
Imports System.Math
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports garleDor.Core
Imports garleDor.Addin
Imports garleDor.Data.BusinessLayer
Imports garleDor.Core.BaseControls
Imports garleDor.Abstracts
Imports garleDor.Core.Languages
Imports System.Windows.Media.Animation
Imports System.Windows.Ink

Partial Public Class GSChart
    Inherits System.Windows.Controls.UserControl
    Implements Interfaces.IExportMulitpleTypes, INotifyPropertyChanged, Interfaces.ISubscribe, Interfaces.ILayout, IDisposable

    Private StrategySignalCombined As Boolean
    Private USE_CHART_INTERVAL As Boolean
    Private AddingTechnicalRunning As Boolean

    ''' <summary>
    ''' Keys are the item GUID, an underscore and a 1-based ordinal (for example "abc_1"), or
    ''' "COMBINEDSIGNAL" for the merged signals. For price levels, signals and patterns, a key being
    ''' present is what marks its graph as already added to the chart.
    ''' </summary>
    Private _ChartPriceLevelOutputItem As New Dictionary(Of String, EnumerableDataSource(Of PriceLevelOutputItem))
    Private _ChartTechnicalOutputItem As New Dictionary(Of String, EnumerableDataSource(Of TechnicalOutputItem))
    Private _ChartSignalOutputItem As New Dictionary(Of String, EnumerableDataSource(Of SignalOutputItem))
    Private _ChartOrders As New Dictionary(Of String, EnumerableDataSource(Of OrderList))
    Private _ChartProfitStudyItems As New Dictionary(Of String, EnumerableDataSource(Of ProfitStudyItem))
    Private _ChartPatternOutputItem As New Dictionary(Of String, EnumerableDataSource(Of CandleStickPatternOutputItem))

    Friend Sub LoadTechnicalOnChart(d As ObservableCollection(Of InputAndAddinReference))
        If Charts.Quote.symbol = Nothing Then Return
        If d.Count = 0 Then Return
        ' Re-entrancy guard: a call that arrives while a load is still running returns at once
        ' instead of adding graphs twice.
        If AddingTechnicalRunning Then Return
        AddingTechnicalRunning = True

        Try
            Dim Technical_Count As Integer
            Dim PreviousGUID As String
            Dim ChartKey As String
            Dim TechnicalData As OutputTechnicalBase
            Dim ItemObj As ElementMarkerPointsGraph
            Dim AreaObj As ElementMarkerPointsGraph
            Dim StrategySignals As List(Of SignalOutput) = New List(Of SignalOutput)
            Dim Signals_Total = 0


            For Each item In d
                Try
                    If item.Addin Is Nothing Then Continue For
                    If item.Input Is Nothing Then Continue For
                    PreviousGUID = item.Addin.UniqueGUID

                    ' The loaded solution is stored on the item, so later loads reuse it instead
                    ' of loading the add-in again.
                    If item.AddinSolution Is Nothing Then item.AddinSolution = Master.Applications.Strategy.LoadAddin(item.Addin)
                    If item.AddinSolution Is Nothing Then Continue For

                    If item.Input.garleDor Is Nothing Then item.Input.garleDor = Master.Applications.Strategy.garleDorAddInConnection

                    ' The cast throws for an input that is not an InputIndicatorBase; the per-item
                    ' Catch swallows that, and the item is skipped without any trace.
                    With CType(item.Input, InputIndicatorBase)
                        .Symbol = Charts.Quote.symbol
                        ' The interval only follows the chart when _UseChartInterval is set;
                        ' otherwise the input keeps its own interval.
                        If _UseChartInterval Then .Interval = Charts.Interval
                        .Time_Span = Charts.Time_Span
                        ' Only when the chart's Time_Span is 25000 are the chart's start and end
                        ' times passed as an explicit range.
                        If Charts.Time_Span = 25000 Then
                            .Chart_DateStart = Charts.StartTime
                            .Chart_DateEnd = Charts.EndTime
                        End If
                        .RequestHint = InputBase.EnumRequestHint.consider_last_period
                    End With

                    TechnicalData = item.AddinSolution.GetData(item.Input)
                    ' Keys and legend links use the item's own GUID, so two items of the same
                    ' add-in get separate graphs.
                    PreviousGUID = item.ItemGUID

                    ' Every signal add-in is counted, even one that returns no data. GetListCount
                    ' needs a point in all of them, so such an add-in leaves the combined signal
                    ' empty.
                    If TypeOf (item.AddinSolution) Is SignalBase Then
                        Signals_Total += 1
                    End If

                    If Not TechnicalData Is Nothing Then
                        If TechnicalData.HasData Then

                            ' The counter restarts for each item, so its outputs are numbered 1,
                            ' 2, 3. For example, three lines of which the middle one is marked
                            ' DoNotDisplayOnChart become "abc_1" and "abc_2".
                            Technical_Count = 0  'Select Unique ID if there is more than one DataSource or Chart
                            If TypeOf (TechnicalData) Is TechnicalOutput Then

                                ' Lines flagged DoNotDisplayOnChart are dropped before numbering,
                                ' so they neither get a graph nor use up an ordinal.
                                CType(TechnicalData, TechnicalOutput).Data.Where(Function(e) e.DoNotDisplayOnChart = False).ToList.ForEach(
                                    Sub(j)
                                        ' One line graph per displayed line, keyed and found again
                                        ' like the other outputs; DataContext ties it to the
                                        ' legend row of the item.
                                        Technical_Count += 1
                                        Dim LineKey As String = PreviousGUID & "_" & Technical_Count
                                        ' Line graphs are looked up by Uid among the chart's
                                        ' LineGraph children rather than through the dictionary,
                                        ' so an existing line is reused and only its data is
                                        ' swapped.
                                        Dim LineObj As LineGraph = MainChartPrice.Children.OfType(Of LineGraph).FirstOrDefault(Function(k) k.Uid = LineKey)
                                        If LineObj Is Nothing Then
                                            LineObj = New LineGraph With {.Tag = "garleDor", .Uid = LineKey, .DataContext = PreviousGUID}
                                            MainChartPrice.Children.Add(LineObj)
                                        End If
                                        If j.Pen IsNot Nothing Then LineObj.LinePen = j.Pen
                                        ' Assigning through the property is what gives the source
                                        ' its X and Y mappings; the graph is then bound to that
                                        ' same stored source.
                                        Me.ChartTechnicalOutputItem(LineKey) = New EnumerableDataSource(Of TechnicalOutputItem)(j.Data)
                                        LineObj.DataSource = Me.ChartTechnicalOutputItem(LineKey)
                                        LineObj.Visibility = If(item.Visible = True, Visibility.Visible, Visibility.Hidden)
                                        ' A line without a pen keeps the graph's current pen and
                                        ' gets no PrepareIndicator call.
                                        If j.Pen IsNot Nothing Then PrepareIndicator(item, j.Pen, item.Visible)
                                    End Sub)

                            ElseIf TypeOf (TechnicalData) Is PriceLevelOutput Then
                                Dim TechData = CType(TechnicalData, PriceLevelOutput)
                                Technical_Count += 1
                                ChartKey = PreviousGUID & "_" & Technical_Count

                                ' A missing key means no graph was made for this ordinal yet.
                                ' Otherwise the existing child is found by Uid; if none carries
                                ' it, AreaObj stays Nothing and only PrepareIndicator runs.
                                If _ChartPriceLevelOutputItem.ContainsKey(ChartKey) = False Then
                                    AreaObj = New ElementMarkerPointsGraph
                                    AreaObj.Marker = New GSChartPriceLevelMarker(TechData.Pen)
                                    AreaObj.Tag = "garleDor"
                                    AreaObj.Uid = ChartKey
                                    MainChartPrice.Children.Add(AreaObj)
                                Else
                                    AreaObj = CType(MainChartPrice.Children.FirstOrDefault(Function(k) CType(k, UIElement).Uid = ChartKey), ElementMarkerPointsGraph)
                                End If

                                If AreaObj IsNot Nothing Then
                                    Me.ChartPriceLevelOutputItem(ChartKey) = New EnumerableDataSource(Of PriceLevelOutputItem)(TechData.Data)
                                    With AreaObj
                                        .DataSource = Me.ChartPriceLevelOutputItem(ChartKey)
                                        .Visibility = If(item.Visible = True, Visibility.Visible, Visibility.Hidden)
                                    End With
                                End If
                                PrepareIndicator(item, TechData.Pen, item.Visible)


                            ElseIf TypeOf (TechnicalData) Is SignalOutput Then

                                Dim TechData = CType(TechnicalData, SignalOutput)
                                ' Continue For moves on to the next item, so a combined signal
                                ' gets no graph, counter step or PrepareIndicator call of its own.
                                If _CombineSignals Then
                                    StrategySignals.Add(TechData)
                                    Continue For
                                End If

                                Technical_Count += 1
                                ChartKey = PreviousGUID & "_" & Technical_Count

                                If _ChartSignalOutputItem.ContainsKey(ChartKey) = False Then
                                    ItemObj = New ElementMarkerPointsGraph
                                    ' The marker colour is fixed when the graph is created; later
                                    ' loads under the same key reuse the existing marker.
                                    ItemObj.Marker = New GSChartSignalMarker(TechData.Flag_Color)
                                    ItemObj.Tag = "garleDor"
                                    ItemObj.Uid = ChartKey
                                    MainChartPrice.Children.Add(ItemObj)
                                Else
                                    ItemObj = CType(MainChartPrice.Children.FirstOrDefault(Function(k) CType(k, UIElement).Uid = ChartKey), ElementMarkerPointsGraph)
                                End If

                                If ItemObj IsNot Nothing Then
                                    Me.ChartSignalOutputItem(ChartKey) = New EnumerableDataSource(Of SignalOutputItem)(TechData.Data)
                                    With ItemObj
                                        .DataSource = Me.ChartSignalOutputItem(ChartKey)
                                        .Visibility = If(item.Visible = True, Visibility.Visible, Visibility.Hidden)
                                    End With
                                End If
                                PrepareIndicator(item, TechData.Flag_Color, item.Visible)

                            ElseIf TypeOf (TechnicalData) Is CandleStickPatternOutput Then

                                Dim TechData = CType(TechnicalData, CandleStickPatternOutput)
                                Technical_Count += 1
                                ChartKey = PreviousGUID & "_" & Technical_Count

                                If _ChartPatternOutputItem.ContainsKey(ChartKey) = False Then
                                    ItemObj = New ElementMarkerPointsGraph
                                    ' The pattern marker is given the add-in's title along with
                                    ' the colour.
                                    ItemObj.Marker = New GSChartPatternMarker(TechData.Flag_Color, item.Addin.Title)

                                    ItemObj.Tag = "garleDor"
                                    ItemObj.Uid = ChartKey
                                    MainChartPrice.Children.Add(ItemObj)
                                Else
                                    ItemObj = CType(MainChartPrice.Children.FirstOrDefault(Function(k) CType(k, UIElement).Uid = ChartKey), ElementMarkerPointsGraph)
                                End If

                                If ItemObj IsNot Nothing Then
                                    Me.ChartPatternOutputItem(ChartKey) = New EnumerableDataSource(Of CandleStickPatternOutputItem)(TechData.Data)
                                    With ItemObj
                                        .DataSource = Me.ChartPatternOutputItem(ChartKey)
                                        .Visibility = If(item.Visible = True, Visibility.Visible, Visibility.Hidden)
                                    End With
                                End If
                                PrepareIndicator(item, TechData.Flag_Color, item.Visible)

                            End If

                        End If
                    End If
                Catch ex As Exception

                End Try

            Next

            'StrategySignals:
            If StrategySignals.Count > 0 Then
                ' The merged signals use one fixed key, so every load replaces the same graph's
                ' data instead of adding another.
                Technical_Count += 1
                ChartKey = "COMBINEDSIGNAL"
                If Not _ChartSignalOutputItem.ContainsKey(ChartKey) Then
                    ItemObj = New ElementMarkerPointsGraph
                    ' The merged graph takes its marker colour from the first signal collected.
                    ItemObj.Marker = New GSChartSignalMarker(StrategySignals(0).Flag_Color)
                    ItemObj.Uid = ChartKey
                    ItemObj.Tag = "garleDor"
                    MainChartPrice.Children.Add(ItemObj)
                Else
                    ItemObj = CType(MainChartPrice.Children.FirstOrDefault(Function(z) CType(z, UIElement).Uid = ChartKey), ElementMarkerPointsGraph)
                End If

                If ItemObj IsNot Nothing Then
                    ' Only points shared by all Signals_Total signal add-ins are shown. Unlike the
                    ' per-item graphs, this graph's Visibility is left as it is.
                    Me.ChartSignalOutputItem(ChartKey) = New EnumerableDataSource(Of SignalOutputItem)(GetListCount(StrategySignals, Signals_Total))
                    With ItemObj
                        .DataSource = Me.ChartSignalOutputItem(ChartKey)
                    End With
                End If
                StrategySignals.Clear()
            End If
            StrategySignals = Nothing


        Catch ex As Exception
            'Exception loading several chart
            System.Diagnostics.Trace.TraceError(ex.ToString())
        End Try
        ' Placed after both Catch blocks, so a failed load does not leave the guard set and block
        ' later loads.
        AddingTechnicalRunning = False

    End Sub

    ''' <summary>
    ''' Being the Default property, indexing the chart with a key reaches the price-level sources.
    ''' Like every getter here, it throws KeyNotFoundException for a key that was never stored.
    ''' </summary>
    Default Property ChartPriceLevelOutputItem(ByVal Key As String) As EnumerableDataSource(Of PriceLevelOutputItem)
        Get
            Return _ChartPriceLevelOutputItem(Key)
        End Get
        Set(value As EnumerableDataSource(Of PriceLevelOutputItem))
            ' A Nothing value is stored as is, without mappings.
            If value IsNot Nothing Then
                value.SetXMapping(AddressOf GetChartXValue)
                value.SetYMapping(
                                        Function(k) Convert.ToDouble(k.Value)
                                    )
            End If
            _ChartPriceLevelOutputItem(Key) = value
        End Set
    End Property

    Property ChartTechnicalOutputItem(Key As String) As EnumerableDataSource(Of TechnicalOutputItem)
        Get
            Return _ChartTechnicalOutputItem(Key)
        End Get
        Set(value As EnumerableDataSource(Of TechnicalOutputItem))
            If value IsNot Nothing Then
                value.SetXMapping(AddressOf GetChartXValue)
                value.SetYMapping(
                                        Function(k) Convert.ToDouble(k.Value)
                                    )
            End If
            _ChartTechnicalOutputItem(Key) = value
        End Set
    End Property


    Property ChartSignalOutputItem(Key As String) As EnumerableDataSource(Of SignalOutputItem)
        Get
            Return _ChartSignalOutputItem(Key)
        End Get
        Set(value As EnumerableDataSource(Of SignalOutputItem))
            If value IsNot Nothing Then
                value.SetXMapping(AddressOf GetChartXValue)
                value.SetYMapping(
                                        Function(k) Convert.ToDouble(k.Value)
                                    )
                ' Each point also hands its SignalType to GSChartSignalMarker.SignalTypeProperty,
                ' so the marker gets the type per point.
                value.AddMapping(GSChartSignalMarker.SignalTypeProperty,
                                        Function(k) k.SignalType
                                    )
            End If
            _ChartSignalOutputItem(Key) = value
        End Set
    End Property

    ''' <summary>
    ''' Orders are placed at their TimeFrame and at their executed price, and the whole OrderList
    ''' item is passed on to ChartOrderMarker.SignalTypeProperty.
    ''' </summary>
    Property ChartOrders(Key As String) As EnumerableDataSource(Of OrderList)
        Get
            Return _ChartOrders(Key)
        End Get
        Set(value As EnumerableDataSource(Of OrderList))
            If value IsNot Nothing Then
                value.SetXMapping(AddressOf GetChartXValue)
                value.SetYMapping(
                                        Function(k) Convert.ToDouble(k.executedPrice)
                                    )
                value.AddMapping(ChartOrderMarker.SignalTypeProperty,
                                        Function(k) k
                                    )
            End If
            _ChartOrders(Key) = value
        End Set
    End Property

    Property ChartProfitStudyItems(Key As String) As EnumerableDataSource(Of ProfitStudyItem)
        Get
            Return _ChartProfitStudyItems(Key)
        End Get
        Set(value As EnumerableDataSource(Of ProfitStudyItem))
            If value IsNot Nothing Then
                value.SetXMapping(AddressOf GetChartXValue)
                ' A profit study is plotted at the executed price of its entry order, matching the
                ' X value taken from the same order.
                value.SetYMapping(
                                        Function(k) Convert.ToDouble(k.EntryOrder.executedPrice)
                                    )
                value.AddMapping(GSChartProfitStudyMarker.SignalTypeProperty, AddressOf GetProfitStudyMarkerValue)
            End If
            _ChartProfitStudyItems(Key) = value
        End Set
    End Property

    Property ChartPatternOutputItem(Key As String) As EnumerableDataSource(Of CandleStickPatternOutputItem)
        Get
            Return _ChartPatternOutputItem(Key)
        End Get
        Set(value As EnumerableDataSource(Of CandleStickPatternOutputItem))
            If value IsNot Nothing Then
                value.SetXMapping(AddressOf GetChartXValue)
                ' A pattern is plotted at the value of its end point, at the same point's date on
                ' X.
                value.SetYMapping(
                                        Function(k) Convert.ToDouble(k.EndPoint.Value)
                                    )
            End If
            _ChartPatternOutputItem(Key) = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the time IsRedrawAllowed last returned True. It starts at the Date default, so the
    ''' first call is allowed.
    ''' </summary>
    Dim lastrecalculatetime As Date  'variable to set last recalculate index and average time

    ''' <summary>
    ''' Returns True at most once per 30 seconds and restarts the window only when it does. For
    ''' example, a call 20 s after the last True gives False, and one at 31 s gives True and resets
    ''' the time.
    ''' </summary>
    Private Function IsRedrawAllowed() As Boolean
        Dim mr As Boolean = Now.Subtract(lastrecalculatetime).TotalSeconds > 30

        If mr = True Then lastrecalculatetime = Now

        Return mr
    End Function


    'This method is necessary to evaluate StrategySignals. Each graphic object could evaluate a day with all strategy signals as list and should not related to its own addin
    Private Function GetListCount(ByVal StrategySignals As List(Of SignalOutput), ByVal SignalAddinCount As Integer) As List(Of SignalOutputItem)
        Dim mr As List(Of SignalOutputItem) = New List(Of SignalOutputItem)
        ' StrategySignals(0) needs a non-empty list; the caller only gets here when Count > 0. The
        ' first signal's points are the candidates, since any point missing from it cannot be in
        ' all of them.
        For Each item In StrategySignals(0).Data
            Dim pDate = item.Date
            Dim pSignalType = item.SignalType
            ' Counts the signal outputs that hold a point with the same date and type. For
            ' example, with three signal add-ins, a buy on a date shown by all three is kept,
            ' while one shown by only two is dropped.
            If StrategySignals.Where(Function(f) f.Data.Where(Function(g) g.Date = pDate AndAlso g.SignalType = pSignalType).Any).Count = SignalAddinCount Then
                mr.Add(item)
            End If
        Next

        Return mr
    End Function


    ''' <summary>
    ''' Builds a root condition with one child per strategy signal and one per strategy pattern.
    ''' Each child is tagged with its kind of combination so the two groups stay apart.
    ''' </summary>
    Private Function GetMarketConditionsInput() As MarketCondition
        Dim mr As MarketCondition = New MarketCondition
        mr.IsRootSystemType = True

        ' Me.StrategySignals is the class member, not the local list of the same name in
        ' LoadTechnicalOnChart.
        For Each item In Me.StrategySignals
            Dim sg As MarketCondition = GetMarketConditionsInput(item)
            sg.ConditionType = MarketCondition.EnumConditionTypes.SignalStrategyCombination
            mr.Add(sg)
        Next

        For Each item In Me.StrategyPatterns
            Dim sg As MarketCondition = GetMarketConditionsInput(item)
            sg.ConditionType = MarketCondition.EnumConditionTypes.SignalPatternCombination
            mr.Add(sg)
        Next

        Return mr
    End Function

    Private Function GetMarketConditionsInput(d As InputAndAddinReference) As MarketCondition
        Dim mr As MarketCondition = New MarketCondition
        ' The condition gets the values returned by Input.Copy and Addin.Copy, but shares the
        ' item's loaded AddinSolution.
        mr.Input = d.Input.Copy
        mr.Addin = d.Addin.Copy
        mr.AddinSolution = d.AddinSolution

        With CType(mr.Input, InputIndicatorBase)
            .Symbol = Charts.Quote.symbol
            ' Unlike LoadTechnicalOnChart, the interval is always taken from the chart here,
            ' whatever _UseChartInterval says.
            .Interval = Charts.Interval
            .Time_Span = Charts.Time_Span
        End With

        Return mr
    End Function




    ''' <summary>
    ''' Legend rows are matched by the item's GUID, the same ID the line graphs carry as
    ''' DataContext.
    ''' </summary>
    Private Function GetChartSeries(item As InputAndAddinReference, Visible As Boolean) As StackPanel
        Return GetChartSeries(item.ItemGUID, Visible)
    End Function

    ''' <summary>
    ''' The legend row whose check box carries the ID; a new row when there is none.
    ''' </summary>
    Private Function GetChartSeries(IndicatorID As String, Visible As Boolean) As StackPanel
        ' Only StackPanel rows are searched, and a row is identified by the Tag of its first
        ' CheckBox.
        For Each row In ChartTechicalsList.Children.OfType(Of StackPanel)()
            Dim chk = row.Children.OfType(Of CheckBox)().FirstOrDefault
            If chk IsNot Nothing AndAlso CStr(chk.Tag) = IndicatorID Then Return row
        Next
        ' With no matching row, PrepareNewIndicator supplies the new row.
        Return PrepareNewIndicator(IndicatorID, Visible)
    End Function

    ''' <summary>
    ''' The place of an indicator point, order or study on the date axis the bars use (GetXDate).
    ''' </summary>
    Private Function GetChartXValue(k As PriceLevelOutputItem) As Double
        ' Each source type gets its own overload because the setters pass these by AddressOf, and
        ' the overload is chosen by the item type of the source.
        Return XAxisPrice.ConvertToDouble(k.Date)
    End Function

    Private Function GetChartXValue(k As TechnicalOutputItem) As Double
        Return XAxisPrice.ConvertToDouble(k.Date)
    End Function

    Private Function GetChartXValue(k As SignalOutputItem) As Double
        Return XAxisPrice.ConvertToDouble(k.Date)
    End Function

    Private Function GetChartXValue(k As OrderList) As Double
        ' Orders are placed by their TimeFrame, not by a Date field.
        Return XAxisPrice.ConvertToDouble(k.TimeFrame)
    End Function

    ''' <summary>A profit study stands at its entry order.</summary>
    Private Function GetChartXValue(k As ProfitStudyItem) As Double
        Return XAxisPrice.ConvertToDouble(k.EntryOrder.TimeFrame)
    End Function

    ''' <summary>A pattern stands at its last bar.</summary>
    Private Function GetChartXValue(k As CandleStickPatternOutputItem) As Double
        Return XAxisPrice.ConvertToDouble(k.EndPoint.Date)
    End Function

    ''' <summary>The profit-study marker is handed the whole study.</summary>
    Private Function GetProfitStudyMarkerValue(k As ProfitStudyItem) As Object
        ' Returns the item itself, not a single value from it.
        Return k
    End Function

End Class
