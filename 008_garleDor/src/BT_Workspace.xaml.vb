' Hosts a backtest workspace that connects a BackTestApplication, taken from a MasterApplication
' whose data source route is Simulation, to the start-up, command-bar, preferences and status
' controls and to an Order_Price_Tower used to edit the order. The constructor gives the
' application to the child controls, initializes it, and then binds this view's DataContext to its
' current backtest. Handlers for the application's events mostly go through Dispatcher.Invoke
' before they touch controls or copy the edited order and its layout into CurrentBackTest. Content
' for the order, preferences and status tabs is created only the first time each is needed, and
' Dispose releases those children and then the application.
Imports garleDor.Abstracts
Imports garleDor.Core
Imports A
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports System.IO
Imports System.Windows.Threading

Public NotInheritable Class BT_Workspace
    Implements IDisposable
    Dim LastRanOrder As String
    ''' <summary>
    ''' The route is set to Simulation on this instance, and _BacktestApp comes from its
    ''' Applications, while _RealMaster holds the master from MasterHolder and is passed to the
    ''' application as RealMaster.
    ''' </summary>
    Friend WithEvents _Master As New MasterApplication
    Friend WithEvents _RealMaster As New MasterApplication
    Friend WithEvents _BacktestApp As BackTestApplication

    Public Event OnRun()
    Public Event OnStop()
    Public Event OnExitWorkspace()


    ''' <summary>
    ''' Guards Dispose(Boolean) so that a second call does nothing.
    ''' </summary>
    Private disposed As Boolean = False
    Private aPreferences As BT_Preferences
    Private aStatus As BackTestingStatus
    ''' <summary>
    ''' TabControl1 and GridRunning get opposite inputs from IsRunning, so whichever one is shown,
    ''' the other is hidden; Dispatcher.Invoke lets the run and stop handlers call this from any
    ''' thread.
    ''' </summary>
    Public Sub ShowHideUI()
        Dispatcher.Invoke(Sub()
                              Me.TabControl1.Visibility = UIHelper.ToVisibilityHidden(Not Me._BacktestApp.IsRunning)
                              Me.GridRunning.Visibility = UIHelper.ToVisibilityHidden(Me._BacktestApp.IsRunning)
                          End Sub)
    End Sub

    Public Sub InitializeFormData()
        Me.DataContext = Me._BacktestApp.CurrentBackTest
    End Sub


    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me.GridRunning.Visibility = System.Windows.Visibility.Hidden
        ' The route is set before BackTest is taken from _Master and initialized.
        _Master.DataSourceContext.Route = Addin.AddInDataApplication.EnumDataSourceRoute.Simulation
        ' This replaces the MasterApplication created by the field initializer with the one
        ' returned by MasterHolder.GetMaster.
        Me._RealMaster = MasterHolder.GetMaster


        Me._BacktestApp = Me._Master.Applications.BackTest
        ' RealMaster and the child controls' BacktestApp are assigned before Initialize, and the
        ' InitializeFormData calls come after it, so every consumer sees the same initialized
        ' application.
        Me._BacktestApp.RealMaster = Me._RealMaster

        Me.BT_StartUp1.BacktestApp = Me._BacktestApp
        Me.BT_CommandBar1.BacktestApp = Me._BacktestApp

        Me._BacktestApp.Initialize()

        Me.BT_CommandBar1.InitializeFormData()
        Me.BT_StartUp1.InitializeFormData()

        Me.InitializeFormData()


        ' The preferences page is created here, so the tab-2 branch of
        ' TabControl1_SelectionChanged normally finds it already present.
        If Me.aPreferences Is Nothing Then
            Me.aPreferences = New BT_Preferences
            Me.tabConfig.Content = Me.aPreferences
            Me.aPreferences.BacktestApp = Me._BacktestApp
            Me.aPreferences.LoadCurrentBackTestPreferences()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the last-run order from its XML in the tower, then loads the order's optimizations
    ''' into a fresh OptimizationManager, sets the experiment number and saved loop state, and
    ''' pushes that state into the order and every condition's strategy.
    ''' </summary>
    Private Sub _BacktestApp_OnLoadLastRanOrder(OrderXML As String, Experiment As Integer, OptimizeState As String) Handles _BacktestApp.OnLoadLastRanOrder
        Dim objXmlDoc1 As XDocument = XDocument.Load(New StringReader(OrderXML))
        Me.OrderFormSelector1.LoadLayout(CType(objXmlDoc1.Root, XElement))
        Dim newOrder As Abstracts.Order = Me.OrderFormSelector1.Order
        Dim loopState As New Global.A.OptimizationManager
        Me._BacktestApp.LoadOptimizations(newOrder, loopState)
        ' The experiment and loop state are set only after LoadOptimizations has been called with
        ' loopState.
        loopState.CurrentExperiment = Experiment
        loopState.SetStateFromLoopState(OptimizeState)
        Me._BacktestApp.ApplyOptimizationLoopStateToOrder(newOrder, loopState)

        ' All conditions share the same loopState, so their strategies receive the same
        ' experiment's values.
        For Each xItem In Me.OrderFormSelector1.Conditions
            Dim ref = xItem.Value
            Dim strat = ref.Strategy
            Me._BacktestApp.ApplyOptimizationLoopStateToStrategy(strat, loopState)
        Next

    End Sub

    Private Sub _BacktestApp_OnRunTest() Handles _BacktestApp.OnRunTest
        Me.ShowHideUI()
    End Sub

    Private Sub _BacktestApp_OnStopTest() Handles _BacktestApp.OnStopTest
        Me.ShowHideUI()
    End Sub

    ''' <summary>
    ''' These only raise events for whatever hosts the workspace; neither calls _BacktestApp
    ''' directly.
    ''' </summary>
    Public Sub RunTest()
        RaiseEvent OnRun()
    End Sub

    Public Sub StopTest()
        RaiseEvent OnStop()
    End Sub
    Public Sub ExitWorkspace()
        ' Disposal runs before OnExitWorkspace is raised, so handlers receive a workspace whose
        ' children and application are already released.
        Me.Dispose()
        RaiseEvent OnExitWorkspace()
    End Sub

    Public Sub LoadFile(Path As String)
        Me.StopTest()

    End Sub

    Private Sub BT_Workspace_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
    End Sub

    ''' <summary>
    ''' Children are disposed before the application, and the master references are cleared last;
    ''' with disposing False only the flag is set.
    ''' </summary>
    Protected Overloads Sub Dispose(disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                Me.DataContext = Nothing
                If Me.OrderFormSelector1 IsNot Nothing Then
                    Me.OrderFormSelector1.Dispose()
                    Me.OrderFormSelector1 = Nothing
                End If

                If Me.aStatus IsNot Nothing Then
                    Me.aStatus.Dispose()
                    Me.aStatus = Nothing
                End If

                If Me.aPreferences IsNot Nothing Then
                    Me.aPreferences.Dispose()
                    Me.aPreferences = Nothing
                End If

                Me.BT_StartUp1.Dispose()
                Me.BT_CommandBar1.Dispose()
                Me._BacktestApp.Dispose()
                Me._BacktestApp = Nothing
                Me._Master = Nothing
                Me._RealMaster = Nothing
            End If
            Me.disposed = True
        End If
    End Sub

    Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Puts a copy of the tower's order on CurrentBackTest, removes its alerts, and binds it to the
    ''' practice account with Backtest routing and Backtesting origin, so the stored order always
    ''' carries these settings whatever the form held.
    ''' </summary>
    Private Sub StoreOrder()
        'Pull Original Contents from Backtest Layout
        Me._BacktestApp.CurrentBackTest.Order = Me.OrderFormSelector1.Order.Copy


        Me._BacktestApp.CurrentBackTest.Order.DropAlerts()
        Dim tmpAcc As New Account
        With tmpAcc
            .accountID = Abstracts.AccountBase.GetPracticeAccountIDShared()
            .BrokerID = "0"
            .accountDesc = "Backtest"
        End With
        With Me._BacktestApp.CurrentBackTest.Order
            .routingDestination = Abstracts.OrderBase.EnumRoutingDestination.Backtest
            .LoadAccounts(tmpAcc)
            .accountID = Abstracts.AccountBase.GetPracticeAccountIDShared()
            .BrokerID = "0"
            .AccountName = "PRACTICE"
            .OrderOrigin = OrderBaseSupersub.EnumOrderOrigin.Backtesting
            ' AlignAccountInfo runs last, after LoadAccounts and the direct account fields have
            ' been set.
            .AlignAccountInfo(tmpAcc)
        End With
    End Sub

    ''' <summary>
    ''' Serializes the tower layout under a "Root" element into OrderLayout; NewForm reads it back
    ''' through FirstNode.
    ''' </summary>
    Private Sub _BacktestApp_BeforeSaveBackTest() Handles _BacktestApp.BeforeSaveBackTest
        Dispatcher.Invoke(New Action(Sub()
                                         Dim o_XElement = New XElement("Root")
                                         OrderFormSelector1.SaveLayout(o_XElement)
                                         Me._BacktestApp.CurrentBackTest.OrderLayout = o_XElement.ToString

                                     End Sub))
    End Sub

    Private Sub TabControl1_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles TabControl1.SelectionChanged
        Select Case Me.TabControl1.SelectedIndex
            Case 0
                Exit Select
            Case 1
                ' WPF throws if an element that already has a parent is added again, so the tower
                ' is added only once and its optimization controls are switched on before it is
                ' added.
                If Me.OrderPanel.Children.Count = 0 Then
                    Me.OrderFormSelector1.AppendOptimizationControls = True
                    Me.OrderPanel.Children.Add(Me.OrderFormSelector1)
                End If
            Case 2
                If Me.aPreferences Is Nothing Then
                    Me.aPreferences = New BT_Preferences
                    Me.tabConfig.Content = Me.aPreferences
                    Me.aPreferences.BacktestApp = Me._BacktestApp
                    Me.aPreferences.LoadCurrentBackTestPreferences()
                End If
            Case 3
                ' The status page is built only the first time tab 3 is selected and then reused.
                If Me.aStatus Is Nothing Then
                    Me.aStatus = New BackTestingStatus
                    Me.tabStatus.Content = Me.aStatus
                    Me.aStatus.BacktestApp = Me._BacktestApp
                    Me.aStatus.InitializeFormData()
                End If
        End Select
    End Sub

    Private Sub _BacktestApp_OnLoadNewBackTest() Handles _BacktestApp.OnLoadNewBackTest
        NewForm()
    End Sub

    ''' <summary>
    ''' Resets the tower and then applies the stored layout, if there is one. Any error is traced
    ''' and swallowed, which leaves the tower in whatever state it had reached.
    ''' </summary>
    Private Sub NewForm()
        Try
            OrderFormSelector1.NewForm()

            ' In VB, a String compared with Nothing is treated as empty, so both a null layout and
            ' an empty layout skip loading.
            If Me._BacktestApp.CurrentBackTest.OrderLayout <> Nothing Then
                Dim objXmlDoc2 As XDocument = XDocument.Load(New StringReader(Me._BacktestApp.CurrentBackTest.OrderLayout))
                Dim xRoot2 = CType(objXmlDoc2.FirstNode, XElement)
                Me.OrderFormSelector1.LoadLayout(xRoot2)
            End If

        Catch ex As System.Exception
            System.Diagnostics.Trace.TraceError("Failed to load the stored order layout: " & ex.ToString())
        End Try
    End Sub

    Private Sub _BacktestApp_OnRequestCurrentBackTestState() Handles _BacktestApp.OnRequestCurrentBackTestState
        Dispatcher.Invoke(New Action(Sub()
                                         StoreOrder()
                                         ' StoreOrder runs first, so CurrentBackTest.Order and
                                         ' OrderLastRan are taken from the same form state.
                                         Me._BacktestApp.CurrentBackTest.OrderLastRan = Me.OrderFormSelector1.Save().ToString
                                     End Sub))
    End Sub


    Private WithEvents OrderFormSelector1 As New Order_Price_Tower


    Private Sub OrderFormSelector1_OnFormChanged() Handles OrderFormSelector1.OnFormChanged
        Dispatcher.Invoke(New Action(Sub()
                                         ' The edited order is copied only once the application
                                         ' reports it is ready to run; edits made earlier stay
                                         ' only in the tower until the next store.
                                         If Me._BacktestApp.IsReadyToRun Then
                                             Me.StoreOrder()
                                         End If
                                     End Sub))
    End Sub

    Private Sub _BacktestApp_OnUpdateStatus() Handles _BacktestApp.OnUpdateStatus
        Dispatcher.Invoke(New Action(Sub()
                                         Me.BackTestStatus.Text = Me._BacktestApp.CurrentBackTest.BackTestStatus
                                         Me.BackTestProfit.Text = Me._BacktestApp.CurrentBackTest.BackTestProfit
                                     End Sub))
    End Sub

    Private Sub _BacktestApp_OnExportOrderRequest(aPreferences As BackTestExportConfiguration) Handles _BacktestApp.OnExportOrderRequest
        ' The file base name gets "_Order" appended, so a Base_Name of run1 yields run1_Order in
        ' the configured Path; this parameter hides the aPreferences field.
        Me.OrderFormSelector1.ExportOrder(aPreferences.Path, aPreferences.Base_Name & "_Order")
    End Sub

End Class
