' Plots historical price data as candlesticks plus a price line on a DynamicDataDisplay chart, and
' overlays order markers keyed by a string. SetChartData clears earlier state, then wraps the
' chain's points in two data sources. The setters of those sources attach the X mapping (dates
' through the X axis) and the Y mappings before the sources are bound to the marker graph and the
' line graph. LoadOverlayMarkers keeps one tagged marker graph per key and stores its data source
' through the default indexer, which attaches time and price mappings. The order dictionary and
' the chart type field are the state shared between these paths.
Imports Microsoft.Research.DynamicDataDisplay.ViewportRestrictions
Imports Microsoft.Research.DynamicDataDisplay.DataSources
Imports Microsoft.Research.DynamicDataDisplay.Views
Imports Microsoft.Research.DynamicDataDisplay.Filters
Imports Microsoft.Research.DynamicDataDisplay.Charts
Imports Microsoft.Research.DynamicDataDisplay.Charts.Navigation
Imports Microsoft.Research.DynamicDataDisplay.PointMarkers
Imports Microsoft.Research.DynamicDataDisplay
Imports System.ComponentModel
Imports garleDor.Data
Imports System.Windows

<System.Security.SecuritySafeCritical()>
Partial Public Class Chart_Generic
    Inherits Windows.Controls.UserControl
    Implements INotifyPropertyChanged, IDisposable

    ''' <summary>
    ''' Holds one order data source per overlay key. Entries are written through the indexer and
    ''' emptied by Clear.
    ''' </summary>
    Dim ChartOrdersDictionary As New Dictionary(Of String, EnumerableDataSource(Of Abstracts.OrderList))
    ''' <summary>
    ''' Tag put on every overlay graph this control adds, so that ClearOverlayIndicators removes
    ''' only those children.
    ''' </summary>
    Private Const cAppName As String = "garleDor"

    Public Sub New()
        InitializeComponent()
        MainChartPrice.Children.Add(CursorCoordinateGraph1)
        MainChartPrice.Children.RemoveAll(GetType(Legend))
        ' Values above 1 get two decimals and the rest get four, so 1.23456 shows as 1.23 and
        ' 0.123456 shows as 0.1235.
        CursorCoordinateGraph1.YTextMapping = Function(k) If(k > 1, FormatNumber(k, 2), FormatNumber(k, 4))
        ' The cursor reports X as a double, so it is turned back into a DateTime through the same
        ' axis conversion used by the data mappings.
        CursorCoordinateGraph1.XTextMapping = Function(k) XAxisPrice.ConvertFromDouble(k).ToString("M/dd/yy H:mm")
        CursorCoordinateGraph2.XTextMapping = Function(k) XAxisPrice.ConvertFromDouble(k).ToString("M/dd/yy H:mm")
        CursorCoordinateGraph3.XTextMapping = Function(k) XAxisPrice.ConvertFromDouble(k).ToString("M/dd/yy H:mm")
    End Sub

    Friend Sub LoadOverlayMarkers(d As IEnumerable(Of Abstracts.OrderList), Key As String)
        Dim Sigs = d
        ' Empty input returns early and leaves any existing marker graph for this key unchanged.
        If Sigs.Count = 0 Then Return
        Dim SigKey = Key
        Dim elm As ElementMarkerPointsGraph
        Try
            ' The entry is set to Nothing but the key is kept, so the check below still finds the
            ' key and reuses the existing graph instead of adding a duplicate.
            If ChartOrdersDictionary.ContainsKey(SigKey) Then ChartOrdersDictionary(SigKey) = Nothing
        Catch

        End Try
        If Not ChartOrdersDictionary.ContainsKey(SigKey) Then
            elm = New ElementMarkerPointsGraph() With {.Marker = New ChartOrderMarker, .Tag = cAppName, .Uid = SigKey}
            MainChartPrice.Children.Add(elm)
        Else
            ' Finds the earlier graph by its Uid. If none is found, no data source is assigned.
            elm = MainChartPrice.Children.FirstOrDefault(Function(t) TypeOf t Is ElementMarkerPointsGraph AndAlso DirectCast(t, ElementMarkerPointsGraph).Uid = SigKey)
        End If
        If elm IsNot Nothing Then
            ' Assigning through the indexer attaches the X, Y and marker mappings before the
            ' source is stored and bound.
            ChartOrders(SigKey) = New EnumerableDataSource(Of Abstracts.OrderList)(Sigs)
            elm.DataSource = ChartOrders(SigKey)
        End If
    End Sub

    Default Public Property ChartOrders(Key As String) As EnumerableDataSource(Of Abstracts.OrderList)
        Get
            ' An unknown key throws KeyNotFoundException.
            Return ChartOrdersDictionary(Key)
        End Get
        Set(value As EnumerableDataSource(Of Abstracts.OrderList))
            ' X uses the order's execution time through the price axis, so markers line up with
            ' the price points, and Y is the executed price as a Double.
            value.SetXMapping(Function(k) XAxisPrice.ConvertToDouble(k.orderExecutedTime))
            value.SetYMapping(Function(k) CDbl(k.executedPrice))
            ' Passes the whole order item to the marker's SignalTypeProperty.
            value.AddMapping(ChartOrderMarker.SignalTypeProperty, Function(k) k)
            ChartOrdersDictionary(Key) = value
        End Set
    End Property

    Private WithEvents CursorCoordinateGraph1 As New CursorCoordinateGraph()
    Private WithEvents CursorCoordinateGraph2 As New CursorCoordinateGraph()
    Private WithEvents CursorCoordinateGraph3 As New CursorCoordinateGraph()

    Private Sub YAxisPrice_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles YAxisPrice.SizeChanged
        Dim ideal = Math.Max(YAxisPrice.ActualWidth, 0)
        ' MinWidth only grows, so the axis never narrows when its labels shrink and the plot area
        ' does not shift.
        If ideal > YAxisPrice.MinWidth Then YAxisPrice.MinWidth = ideal
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Overridable Sub NotifyChange(propertyName As String)
        Try
            ' Exceptions thrown by handlers are swallowed.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        Catch

        End Try
    End Sub

    Private Sub Notify(A As EnumerableDataSource(Of HistoricalDataPoint))
        ' Both price sources share this X mapping: each point's date is converted through the X
        ' axis.
        A.SetXMapping(Function(k) XAxisPrice.ConvertToDouble(k.Date))
    End Sub
    Dim _pricelineds As EnumerableDataSource(Of HistoricalDataPoint)
    Public Property PriceLineDS() As EnumerableDataSource(Of HistoricalDataPoint)
        Get
            Return _pricelineds
        End Get
        Set(value As EnumerableDataSource(Of HistoricalDataPoint))
            Notify(value)
            ' The chart type picks the plotted field. close and line both plot Close, and any
            ' other value leaves Y unmapped.
            Select Case _ECharttype
                Case HistQuoteDataBaseRequest.EnumChartTypes.close
                    value.SetYMapping(Function(k) k.Close)
                Case HistQuoteDataBaseRequest.EnumChartTypes.line
                    value.SetYMapping(Function(k) k.Close)
                Case HistQuoteDataBaseRequest.EnumChartTypes.high
                    value.SetYMapping(Function(k) k.High)
                Case HistQuoteDataBaseRequest.EnumChartTypes.low
                    value.SetYMapping(Function(k) k.Low)
                Case HistQuoteDataBaseRequest.EnumChartTypes.open
                    value.SetYMapping(Function(k) k.Open)
            End Select
            _pricelineds = value
            NotifyChange("PriceLineDS")
        End Set
    End Property


    Dim _priceds As EnumerableDataSource(Of HistoricalDataPoint)
    Public Property PriceDS() As EnumerableDataSource(Of HistoricalDataPoint)
        Get
            Return _priceds
        End Get
        Set(value As EnumerableDataSource(Of HistoricalDataPoint))
            Notify(value)
            ' Close is the Y value, and open, high and low are added as extra mappings read by the
            ' candlestick markers.
            value.SetYMapping(Function(k) k.Close)
            value.AddMapping(CandleStickPointMarker.OpenProperty, Function(k) k.Open)
            value.AddMapping(CandleStickPointMarker.HighProperty, Function(k) k.High)
            value.AddMapping(CandleStickPointMarker.LowProperty, Function(k) k.Low)
            _priceds = value
            NotifyChange("PriceDS")
        End Set
    End Property

    Public Sub Clear()
        ClearOverlayIndicators()
        MarkerPointsGraph1.DataSource = Nothing
        MainChartPriceLine.DataSource = Nothing
        ' The fields are reset directly, so no PropertyChanged is raised here.
        _priceds = Nothing
        _pricelineds = Nothing
        ChartOrdersDictionary.Clear()
    End Sub

    Public Sub SetChartData(h As HistoricalDataPointChain)
        ' Clear runs first, so passing Nothing simply empties the chart.
        Clear()
        If h Is Nothing Then Exit Sub

        PriceDS = New EnumerableDataSource(Of HistoricalDataPoint)(h.Data)
        ' Each graph gets its own source over the same points. A single source would have its Y
        ' mapping replaced by whichever setter ran last.
        PriceLineDS = New EnumerableDataSource(Of HistoricalDataPoint)(h.Data)

        MarkerPointsGraph1.DataSource = PriceDS
        MainChartPriceLine.DataSource = PriceLineDS

    End Sub

    Private Sub FitViewportToView()
        MainChartPrice.Viewport.FitToView()
    End Sub

    Private Sub ClearOverlayIndicators()
        Try
            ' Picks line and marker graphs carrying the app tag. ToList copies them first so the
            ' Children collection is not changed while it is being enumerated.
            MainChartPrice.Children.Where(Function(l)
                                              If TypeOf l Is LineGraph Then
                                                  If DirectCast(l, LineGraph).Tag = cAppName Then Return True
                                              ElseIf TypeOf l Is ElementMarkerPointsGraph Then
                                                  If DirectCast(l, ElementMarkerPointsGraph).Tag = cAppName Then Return True
                                              End If : Return False
                                          End Function).ToList().ForEach(Sub(l)
                                                                             Try
                                                                                 MainChartPrice.Children.Remove(l)
                                                                             Catch

                                                                             End Try
                                                                         End Sub)
        Catch

        End Try
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' No resources are released; only the flag is set.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Public Sub FitToView()
        MainChartPrice.FitToView()
    End Sub

    ''' <summary>
    ''' Defaults to line, so the price line plots Close.
    ''' </summary>
    Private _ECharttype As HistQuoteDataBaseRequest.EnumChartTypes = HistQuoteDataBaseRequest.EnumChartTypes.line

End Class
