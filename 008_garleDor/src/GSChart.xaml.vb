' Holds the state of a chart user control built on DynamicDataDisplay. It keeps observable lists
' of strategy add-in references by kind, and raises events when the interval, chart type, time
' span, menus or configuration change. Chart data lives in enumerable data sources for the price,
' volume and technical series, plus per-kind dictionaries of overlay sources keyed by string. The
' constructor turns on the order menu before building the XAML-defined visuals, then sets the
' number format of two of them.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Windows.Controls
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Core
Imports garleDor.Data
Imports garleDor.Interfaces
Imports Microsoft.Research.DynamicDataDisplay
Imports Microsoft.Research.DynamicDataDisplay.Charts
Imports Microsoft.Research.DynamicDataDisplay.Charts.Navigation
Imports Microsoft.Research.DynamicDataDisplay.DataSources

<System.Security.SecuritySafeCritical>
Partial Public Class GSChart
    Inherits UserControl
    Implements IExportMulitpleTypes, ILayout, ISubscribe, INotifyPropertyChanged, IDisposable

#Region "Properties & Attributes"

    ''' <summary>
    ''' Each collection holds the add-in references of one kind (signals, technicals, price levels,
    ''' patterns); being observable, every add or remove raises a collection-change notification to
    ''' any listener.
    ''' </summary>
    Friend StrategySignals As New ObservableCollection(Of InputAndAddinReference)
    Friend StrategyTechnicals As New ObservableCollection(Of InputAndAddinReference)
    Friend StrategyPriceLevels As New ObservableCollection(Of InputAndAddinReference)
    Friend StrategyPatterns As New ObservableCollection(Of InputAndAddinReference)

    Dim MasterApplicationRef As MasterApplication

    Private _workStatus As EnumChartWorkStatus

    Public Event OnChartIntervalChange As OnChartIntervalChangeEventHandler
    Public Event OnChartTypeChange As OnChartTypeChangeEventHandler
    Public Event OnChartTimeSpanChange As OnChartTimeSpanChangeEventHandler

    Public Event OnLoadChartMenus As OnLoadChartMenusEventHandler

    Public Event OnConfigurationChanged As OnConfigurationChangedEventHandler

    Public Event OnIntervalChange As OnIntervalChangeEventHandler

    Const _AppName As String = "garleDor"

    ''' <summary>
    ''' WithEvents lets Handles clauses in this class react to the manager's events; the instance
    ''' exists from construction on.
    ''' </summary>
    Public WithEvents Charts As New ChartViewManager
    Private WithEvents TriggerMenu As New MenuExtended

    ''' <summary>
    ''' _isLoading starts False and _showVolume True; the other fields start at their type defaults
    ''' (Nothing, 0, False).
    ''' </summary>
    Private _lastSymbol As String
    Private _barCount As Integer
    Private _isLoading As Boolean = False
    Private _showVolume As Boolean = True

    Private _SelectedAccount As AccountBase

    Private _Master As MasterApplication
    ''' <summary>The indicator dialog's last "Width,Height,Top,Left", so the next opening restores it.</summary>
    Private strCHBounds As String
    ''' <summary>Saved and restored with the layout.</summary>
    Private _LastPosition As String
    ''' <summary>Set while an order or profit-study overlay is rebuilt, so the rebuild is not entered twice.</summary>
    Private _LoadingOrdersOverlay As Boolean
    Private _LoadingProfitStudyOverlay As Boolean
    ''' <summary>True when the last AddChart switched to another symbol.</summary>
    Private _QuoteChanged As Boolean
    ''' <summary>The user's answer to restoring the saved indicators; None until asked.</summary>
    Private RestoreSavedIndicators As MessageBoxResult

#End Region

#Region "Chart Printing"

    Private lastItem As MenuItemExtended
#End Region

#Region "Orders Menu "

    Private WithEvents OrdersShowBuySells As New CheckBox
    Private WithEvents OrdersShowProfitIndicator As New CheckBox

#End Region

#Region "Signals Menu"

    Private Line1 As New MenuItemExtended
    Private Line2 As New MenuItemExtended

    Private SplitLine1 As New MenuItemExtended
    Private SplitLine2 As New MenuItemExtended

    Private SplitLine3 As New MenuItemExtended
    Private lastChartMenuItem As New MenuItemExtended
#End Region

#Region "Custom Chart Loading"

    Private WithEvents ioLoadChartsOnFile As New MenuItemExtended
    Private CustomChartItem1 As New MenuItemExtended
    Private CustomChartItem2 As New MenuItemExtended

#End Region

#Region "Refactoring"

#End Region

#Region "Data Sources"

    Private _isRefreshing As Boolean = False
    Private _isDragging As Boolean
    Private _isZoomed As Boolean

    ''' <summary>
    ''' These stay Nothing until a series is assigned, so code reading them before then must allow
    ''' for Nothing.
    ''' </summary>
    Private PriceDataSource As EnumerableDataSource(Of HistoricalDataPoint)
    Private VolumeDataSource As EnumerableDataSource(Of HistoricalDataPoint)
    Private TechnicalDataSource As EnumerableDataSource(Of HistoricalDataPoint)

    ''' <summary>
    ''' Declared WithEvents so each of the three graphs can have its events handled through Handles
    ''' clauses.
    ''' </summary>
    Private WithEvents CursorCoordinateGraph1 As New CursorCoordinateGraph
    Private WithEvents CursorCoordinateGraph2 As New CursorCoordinateGraph
    Private WithEvents CursorCoordinateGraph3 As New CursorCoordinateGraph

    Private _priceRangeSet As Boolean
    Private _volumeRangeSet As Boolean

    ''' <summary>
    ''' Dictionary keys are unique, so each key maps to at most one overlay source of that kind.
    ''' </summary>
    Private PriceLevelDataSources As New Dictionary(Of String, EnumerableDataSource(Of PriceLevelOutputItem))
    Private TechnicalDataSources As New Dictionary(Of String, EnumerableDataSource(Of TechnicalOutputItem))
    Private SignalDataSources As New Dictionary(Of String, EnumerableDataSource(Of SignalOutputItem))
    Private OrderDataSources As New Dictionary(Of String, EnumerableDataSource(Of OrderList))
    Private ProfitStudyDataSources As New Dictionary(Of String, EnumerableDataSource(Of ProfitStudyItem))
    Private PatternDataSources As New Dictionary(Of String, EnumerableDataSource(Of CandleStickPatternOutputItem))

    ''' <summary>
    ''' Evaluated once when the control is created, from local time, to one year before that moment;
    ''' it does not advance afterwards.
    ''' </summary>
    Private _startDate As DateTime = Now.AddYears(-1)

#End Region

#Region "Creation & Activation"

    Public Sub New()
        ' Assigned before InitializeComponent, so the value is already in place while the
        ' XAML-defined parts are built.
        SupportsOrderMenu = True
        InitializeComponent()
        ' At least two decimals, up to five: 12.5 shows as 12.50 and 0.1234567 as 0.12346.
        YAxisTechnical.ContentStringFormat = "{0:0.00###}"
        MainChartPrice.ContentStringFormat = "{0:0.00###}"
    End Sub

#End Region

End Class
