' Wraps a single chart control, GSChart1, in a WPF user control and forwards every layout, quote,
' order, profit-study and indicator call straight to it. The chart's interval, indicator,
' configuration and menu events are re-raised here, so a host subscribes to this view only. A new
' GUID string is assigned in the constructor, but GSChart1 receives it only when the Loaded event
' fires. Disposal cleans the LayoutRoot grid at most once.
Imports System.Collections.Generic

Imports System.Windows.Controls
Imports garleDor.Interfaces

''' <summary>
''' The chart view is a self contained user control that hosts the chart component.
''' </summary>
Partial Public NotInheritable Class ChartView
    Inherits UserControl
    Implements ILayout
    Implements ISubscribe
    Implements IItemGUID, ISelectedAccount
    Implements IDisposable

    Public Event OnChartIntervalChange(ByVal e As Data.HistQuoteDataBaseRequest.EnumBarInterval)

    Public Event OnLoadChartMenus()

    Public Event OnConfigurationChanged()

    Public Event OnIndicatorsChanged()

    ''' <summary>
    ''' Guards Dispose(Boolean) so the LayoutRoot cleanup runs only on the first call; it becomes
    ''' True after any call, whatever the disposing flag.
    ''' </summary>
    Private mBeingDisposed As Boolean = False

    ''' <summary>
    ''' One value serves both IItemGUID and ISubscribe; it is set in the constructor and copied to
    ''' GSChart1 in ChartView_Loaded.
    ''' </summary>
    Public Property ItemGUID As String Implements IItemGUID.ItemGUID, ISubscribe.ItemGUID

    ''' <summary>
    ''' Nothing is stored in this view; reads and writes pass straight through to GSChart1.
    ''' </summary>
    Public Property SelectedAccount As Abstracts.AccountBase Implements ISelectedAccount.SelectedAccount
        Get
            Return GSChart1.SelectedAccount
        End Get
        Set(ByVal value As Abstracts.AccountBase)
            GSChart1.SelectedAccount = value
        End Set
    End Property


    Public Function Save() As String
        ' The chart's saved state is turned into text with ToString, so the caller always gets a
        ' String whatever type Save returns.
        Return GSChart1.Save.ToString
    End Function


    Public Sub Load(ByVal e As String)
        GSChart1.LoadLayout(e)
    End Sub

    Public Sub New()
        ' The GUID is assigned before InitializeComponent runs, so it already exists when the
        ' child controls are created.
        ItemGUID = System.Guid.NewGuid.ToString
        Call InitializeComponent()

    End Sub

    Public Sub LoadLayout(layout As XElement) Implements ILayout.LoadLayout
        Me.GSChart1.LoadLayout(layout)
    End Sub

    Public Sub SaveLayout(layout As XElement) Implements ILayout.SaveLayout
        Me.GSChart1.SaveLayout(layout)
    End Sub

    ''' <summary>
    ''' Displays the buy and sells on the chart (or not)
    ''' </summary>
    Public Property ShowBuySellsOrders() As Boolean
        Get
            Return GSChart1.ShowBuySellsOrders
        End Get
        Set(value As Boolean)
            GSChart1.ShowBuySellsOrders = value
        End Set
    End Property


    ''' <summary>
    ''' Displays the profit indicators on the chart (or not)
    ''' </summary>
    Public Property ShowProfitIndicatorOrders() As Boolean
        Get
            Return GSChart1.ShowProfitIndicatorOrders
        End Get
        Set(value As Boolean)
            GSChart1.ShowProfitIndicatorOrders = value
        End Set
    End Property

    ''' <summary>
    ''' Cleanup runs only when disposing is True and this is the first call, because the flag is set
    ''' on every path; a first call with False marks the view disposed without cleaning the grid.
    ''' </summary>
    Protected Sub Dispose(ByVal disposing As Boolean)
        If (Not Me.mBeingDisposed) Then
            If disposing Then
                garleDor.Tools.ToolSet.CleanGrid(Me.LayoutRoot)
            End If
        End If
        Me.mBeingDisposed = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Tells the runtime not to run a finalizer for this instance, since Dispose has already
        ' run.
        System.GC.SuppressFinalize(Me)
    End Sub

    Public Sub SetQuote(q As Abstracts.Quote)
        ' The quote is handed to GSChart1.AddChart, so what happens to quotes already on the chart
        ' depends on that method.
        GSChart1.AddChart(q)
    End Sub


    Public Sub Clear()
        Me.GSChart1.Clear()
    End Sub

    ''' <summary>
    ''' Sets the view back to the default view
    ''' </summary>
    Public Sub FitToView()
        Me.GSChart1.FitToView()
    End Sub

    ''' <summary>
    ''' Handles the on chart interval change event.
    ''' </summary>
    ''' <param name="E"></param>
    Private Sub OnNewIntervalSelected(ByVal E As Data.HistQuoteDataBaseRequest.EnumBarInterval) Handles GSChart1.OnChartIntervalChange
        ' The host listens only to this view's event, so the chart's interval choice reaches it
        ' through this handler.
        RaiseEvent OnChartIntervalChange(E)
    End Sub

    Private Sub GSChart1_OnIndicatorsChanged() Handles GSChart1.OnIndicatorsChanged
        RaiseEvent OnIndicatorsChanged()
    End Sub

    Private Sub GSChart1_OnConfigurationChanged() Handles GSChart1.OnConfigurationChanged
        RaiseEvent OnConfigurationChanged()
    End Sub

    Private Sub GSChart1_OnLoadChartMenus() Handles GSChart1.OnLoadChartMenus
        RaiseEvent OnLoadChartMenus()
    End Sub

    Private Sub ChartView_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        ' Until Loaded fires, GSChart1 keeps whatever ItemGUID it had before.
        Me.GSChart1.ItemGUID = Me.ItemGUID
    End Sub

    Public Sub LoadOrders(e As List(Of Abstracts.OrderList))
        Me.GSChart1.LoadOrdersOverlay(e)
    End Sub

    Public Sub LoadProfitStudy(e As List(Of Abstracts.OrderList), h As IEnumerable(Of Data.HistoricalDataPoint))
        ' The orders and the historical data points go to the chart together in one call.
        Me.GSChart1.LoadProfitStudyOverlay(e, h)
    End Sub

    Public Sub LoadTechnicalIndicators()
        Me.GSChart1.LoadTechnicalData()
    End Sub

End Class
