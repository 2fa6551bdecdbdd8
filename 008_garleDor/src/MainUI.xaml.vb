Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup

Imports garleDor.Abstracts
Imports garleDor.Core
Imports garleDor.Provider

''' <summary>
''' Main window content that lays out the header, workspace and alert grids, starts the application
''' services at login, keeps the session alive, drives layout auto-save and owns the two web service
''' clients it closes on log-off or dispose.
''' </summary>
Public NotInheritable Class MainUI
    Implements System.IDisposable

    '********************************************************************************************************************
    ' Global Resources
    '********************************************************************************************************************
    Friend Shared LinkHeaderEventManager As New EventHandlerManager
    '********************************************************************************************************************
    ' Events
    '********************************************************************************************************************
    Friend Event OnLogOut(ByVal Message As UIApplication.EnumLogOutReason)
    '********************************************************************************************************************
    ' Properties
    '********************************************************************************************************************
    Private WithEvents TimerDataProc As New System.Windows.Threading.DispatcherTimer() ' Use to update data for application on time
    ''' <summary>
    ''' Drives periodic layout saving; AutoSaveSettings sets its interval and decides whether it
    ''' runs.
    ''' </summary>
    Private WithEvents AutoSave As New System.Windows.Threading.DispatcherTimer()
    Private WithEvents Workspace1 As New WorkSpace()
    Public WithEvents SectionHeader1 As New Header()
    Public WithEvents AlertSystemUI1 As New AlertSystemUI()
    ''' <summary>
    ''' The following WithEvents fields are assigned in Login from Master.Applications, which is
    ''' what attaches their Handles methods; until then no UI, IO or Messaging events reach this
    ''' class.
    ''' </summary>
    Private WithEvents _UI As UIApplication
    Private WithEvents _IO As IOApplication
    Private WithEvents QUickTipWIn As QuickTipWindow
    Private WithEvents _Messaging As MessagingApplication
    Private WithEvents _Master As Core.MasterApplication
    ''' <summary>
    ''' Fetches the master on first use and caches it; after Dispose clears the field, the next
    ''' access fetches it again.
    ''' </summary>
    Friend ReadOnly Property Master() As MasterApplication
        Get
            ' Only a Nothing cache triggers a fetch, so once set the same instance is reused and
            ' its events stay wired to the _Master handlers.
            If _Master Is Nothing Then
                _Master = A.MasterHolder.GetMaster
            End If
            Return _Master
        End Get
    End Property
    Private WithEvents _TradeDeskService As garleDor.TradeDeskWS.TradeDeskWSSoapClient
    ''' <summary>
    ''' Builds the SOAP client once, pointing it at the same host the application was loaded from,
    ''' and caches it until LogOutCompleted aborts it and clears the field.
    ''' </summary>
    Friend ReadOnly Property TradeDeskService() As garleDor.TradeDeskWS.TradeDeskWSSoapClient
        Get
            Dim currentUri As Uri
            If _TradeDeskService Is Nothing Then

                Dim _newUri As String = Nothing
                currentUri = garleDor.Tools.ToolSet.GetCurrentUri
                _newUri = currentUri.GetLeftPart(UriPartial.Authority)
                _newUri = _newUri.ToLower

                Dim securityMode As ServiceModel.BasicHttpSecurityMode = ServiceModel.BasicHttpSecurityMode.None
                ' Transport security is used only when the current address is HTTPS; any other
                ' scheme gets an unsecured binding.
                If String.Equals(currentUri.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) Then
                    securityMode = ServiceModel.BasicHttpSecurityMode.Transport
                End If

                Dim endpoint As New System.ServiceModel.EndpointAddress(String.Format("{0}/ws/TradeDeskWS.asmx", _newUri))
                ' Both limits are 2,097,152 bytes (2 MiB), so replies or arrays larger than that
                ' are rejected by the binding.
                Dim binding As New System.ServiceModel.BasicHttpContextBinding(securityMode) With {.MaxReceivedMessageSize = 2097152}
                binding.ReaderQuotas.MaxArrayLength = 2097152
                _TradeDeskService = New TradeDeskWS.TradeDeskWSSoapClient(binding, endpoint)
            End If
            Return _TradeDeskService
        End Get
    End Property
    Private WithEvents _TradeDeskWS_WCF As garleDor.Webservices.BroadcastorServiceClient
    ''' <summary>
    ''' Time of the last keep-alive; starts at construction, so the first timer tick after login
    ''' normally sends one.
    ''' </summary>
    Private SessionLastActive As DateTime = Now
    Public Sub HandleBroadcast(sender As Object, e As System.EventArgs)

    End Sub
    ''' <summary>
    ''' Lazily creates the duplex broadcast client; server callbacks go through a
    ''' BroadcastorCallback whose handler is HandleBroadcast.
    ''' </summary>
    Friend ReadOnly Property TradeDeskWS_WCF_Client() As garleDor.Webservices.BroadcastorServiceClient
        Get
            Dim currentUri As Uri
            If _TradeDeskWS_WCF Is Nothing Then

                Dim _newUri As String = Nothing
                currentUri = garleDor.Tools.ToolSet.GetCurrentUri
                _newUri = currentUri.GetLeftPart(UriPartial.Authority)
                ' Lower-cases the authority and replaces "https" with "http", so the broadcast
                ' endpoint is addressed over plain HTTP whatever scheme the page used, matching
                ' the unsecured dual binding below.
                _newUri = _newUri.ToLower.Replace("https", "http")

                Dim endpoint As New System.ServiceModel.EndpointAddress(String.Format("{0}/ws/BroadcastService.svc", _newUri))
                Dim Binding = New ServiceModel.WSDualHttpBinding(ServiceModel.WSDualHttpSecurityMode.None)

                Dim _BC As New BroadcastorCallback()
                _BC.SetHandler(New EventHandler(AddressOf HandleBroadcast))
                ' The instance context carries the callback object, which receives server pushes
                ' for the life of the client.
                Dim instanceContext As New ServiceModel.InstanceContext(_BC)
                _TradeDeskWS_WCF = New garleDor.Webservices.BroadcastorServiceClient(instanceContext, Binding, endpoint)

            End If
            Return _TradeDeskWS_WCF
        End Get
    End Property

    '********************************************************************************************************************
    ' Call Back
    '********************************************************************************************************************
    Public NotInheritable Class BroadcastorCallback
        Implements garleDor.Webservices.IBroadcastorServiceCallback


        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        ' Data Member
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Private _context As System.Threading.SynchronizationContext = System.ComponentModel.AsyncOperationManager.SynchronizationContext

        Private _Callback As EventHandler

        ''' <summary>
        ''' Must be called before any broadcast arrives, because Proc invokes the stored handler
        ''' without a check.
        ''' </summary>
        Public Sub SetHandler(handler As EventHandler)
            _Callback = handler
        End Sub

        Public Sub BroadcastToClient(ByVal eventData As Webservices.EventDataType) Implements Webservices.IBroadcastorServiceCallback.BroadcastToClient

            ' Post queues the work and returns at once, so the service thread does not wait for
            ' the UI to handle the event.
            _context.Post(New System.Threading.SendOrPostCallback(AddressOf Proc), eventData)

        End Sub

        Private Sub Proc(ByVal state As Object)
            ' The event data is passed as the sender argument and the EventArgs are Nothing;
            ' handlers must read the payload from sender.
            _Callback.Invoke(state, Nothing)
        End Sub

    End Class
    '********************************************************************************************************************
    ' Methods - Initialization
    '********************************************************************************************************************
    Sub New()


        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Build()
    End Sub
    ''' <summary>
    ''' Stopping and restarting the timer resets its countdown, postponing the next save by a full
    ''' interval; a stopped timer is left stopped.
    ''' </summary>
    Private Sub UpdateAutoSaveLayout()
        If AutoSave.IsEnabled = True Then
            AutoSave.Stop()
            AutoSave.Start()
        End If
    End Sub
    ''' <summary>
    ''' Applies the layout config: the interval is in minutes (a setting of 5 gives a 5-minute
    ''' timer), and the timer runs only while AutoSaveLayout is on.
    ''' </summary>
    Private Sub AutoSaveSettings()
        AutoSave.Interval = TimeSpan.FromMinutes(Master.Applications.Config.Layout.AutoSaveLayoutIntervals)
        If Master.Applications.Config.Layout.AutoSaveLayout = True Then
            ' Only starts a stopped timer, so re-applying settings does not restart an already
            ' running countdown.
            If AutoSave.IsEnabled = False Then
                AutoSave.Start()
            End If
        Else
            If AutoSave.IsEnabled Then
                AutoSave.Stop()
            End If
        End If

    End Sub
    '********************************************************************************************************************
    ' Methods - Handles Controls
    '********************************************************************************************************************
    Private Sub SetupGrid(ByVal A As Grid)
        ' Gives a grid two rows: row 0 fixed at UserControlHeight for the header, row 1 star-sized
        ' to take all remaining space; existing rows are cleared first.
        With A
            .RowDefinitions.Clear()
            .RowDefinitions.Add(New RowDefinition())
            .RowDefinitions(0).Height = New System.Windows.GridLength(UserControlHeight)

            .RowDefinitions.Add(New RowDefinition())
            .RowDefinitions(1).Height = New System.Windows.GridLength(1, GridUnitType.Star)

        End With
    End Sub
    ''' <summary>
    ''' With a control, it is added to the grid and placed in the given row; rows must already
    ''' exist, so SetupGrid has to run on that grid first.
    ''' </summary>
    Private Sub AddControlToGrid(ByVal TheGrid As Grid, ByVal TheControl As UserControl, ByVal RowIdx As Integer)
        If TheControl Is Nothing Then
            TheGrid.RowDefinitions(RowIdx).Height = New System.Windows.GridLength(RowIdx)
        Else
            TheGrid.Children.Add(TheControl)
            Grid.SetRow(TheControl, RowIdx)
        End If


    End Sub
    ''' <summary>
    ''' Layers all sub-grids inside the container; children added later draw above earlier ones, so
    ''' the tooltip grid, added last, sits on top.
    ''' </summary>
    Private Sub Build()
        '' ================================ Build Grid Structure ================================
        Me.Content = _Grid_Container
        _Grid_Container.Children.Add(_Grid_UI)
        _Grid_Container.Children.Add(_Grid_SectionUI)
        _Grid_Container.Children.Add(_Grid_HeaderUI)
        _Grid_Container.Children.Add(_Grid_HeaderNotify)
        _Grid_Container.Children.Add(_Grid_WorkspaceUI)
        _Grid_Container.Children.Add(_Grid_UserAlertUI)
        ' Both section and header grids get the same two-row shape, so the header in row 0 and the
        ' workspace in row 1 line up, and the header-mode handler can resize the two row-0 heights
        ' together.
        SetupGrid(_Grid_SectionUI)
        SetupGrid(_Grid_HeaderUI)
        _Grid_Container.Children.Add(_Grid_Tooltip)
        '' ================================ Header User Controls ================================
        Panel.SetZIndex(SectionHeader1, 100)
        '[Header Section]
        AddControlToGrid(_Grid_HeaderUI, SectionHeader1, 0)

        '[Workspace Section !!! This control will contain all the Workspaces]
        AddControlToGrid(_Grid_SectionUI, Workspace1, 1)
        '' ================================ User Message Notifications Section ================================
        _Grid_UserAlertUI.Children.Add(AlertSystemUI1)
        ' Pins alerts to the top-left, offset 350 pixels from the left edge.
        AlertSystemUI1.HorizontalAlignment = HorizontalAlignment.Left
        AlertSystemUI1.VerticalAlignment = VerticalAlignment.Top
        AlertSystemUI1.Margin = New Thickness(350, 0, 0, 0)

    End Sub
    Public Sub NotifyUserAlive()
        ' Fires an asynchronous keep-alive for the current user; the result is not awaited here.
        TradeDeskService.NotifyUserAliveAsync(Master.CurrentUser.ID)
    End Sub
    ''' <summary>
    ''' Prepares a gsWindow as a draggable native tool-box dialog that may leave its parent,
    ''' restores its saved position and closes on Escape.
    ''' </summary>
    Friend Sub SetupDialog(ByVal t As gsWindow)
        With t
            .IsNativeWindow = True
            .DialogMode = WindowStyle.ToolWindow
            .CanDrag = True
            .RemainInsideParent = False
            .LoadPosition()
            .AddEscapeKeyClose()
            .SetupDialog(gsWindow.DialogTypes.ToolBox)
        End With
    End Sub
    Friend Sub ShowDialog(ByVal t As gsWindow)
        t.Show(Canvas1)


    End Sub
    ''' <summary>
    ''' Shows the order preview modally; the caller's OnComplete is invoked only when the dialog
    ''' returns True, so cancel or close gives no callback.
    ''' </summary>
    Public Sub ShowPreviewOrderDialog(ByVal e As Interfaces.IPreviewOrder, ByVal c As garleDor.Abstracts.Order)
        Dim Wind As New PreviewOrderPanelDialog
        With Wind
            .Add(c)
            .Width = 400
            .Height = 332
            .Title = "Preview Order"
            .WindowStyle = WindowStyle.ToolWindow
            .ResizeMode = ResizeMode.NoResize
            .WindowStartupLocation = WindowStartupLocation.CenterOwner

        End With
        ' The argument reports the order with a Nothing second value and True as confirmation.
        If Wind.ShowDialog = True Then e.OnComplete(New garleDor.Abstracts.PreviewOrderArgument(c, Nothing, True))
        Wind.Dispose()
        Wind = Nothing
    End Sub

    ''' <summary>
    ''' Opens the settings dialog with no particular panel preselected.
    ''' </summary>
    Friend Sub ShowConfigurationSettings()
        ShowConfigurationSettings(Core.ConfigApplication.EnumSettingPanels.NoneSet)
    End Sub
    Private Sub ShowAboutMe()
        Dim Dia As New AboutMe
        With Dia
            .Width = 400
            .Height = 382
            .Title = "About garleDor"
            .WindowStyle = WindowStyle.ToolWindow
            .ResizeMode = Windows.ResizeMode.NoResize
            .WindowStartupLocation = WindowStartupLocation.CenterOwner
        End With

        Dia.ShowDialog()
        Dia.Dispose()
        Dia = Nothing
    End Sub
    ''' <summary>
    ''' Opens settings on the given panel; only when the user accepts are the auto-save timer and
    ''' header refreshed from the new config.
    ''' </summary>
    Friend Sub ShowConfigurationSettings(ByVal PanelName As Core.ConfigApplication.EnumSettingPanels)
        Dim Dia As New SettingsDialog(PanelName)
        With Dia
            .Width = 600
            .Height = 432
            .Title = "Settings & Preferences"
            .WindowStyle = WindowStyle.ToolWindow
            .WindowStartupLocation = WindowStartupLocation.CenterScreen
            .ResizeMode = Windows.ResizeMode.NoResize
        End With

        ' Auto-save is re-applied before the header so the timer reflects the new interval even if
        ' the header refresh fails.
        If Dia.ShowDialog = True Then
            AutoSaveSettings()
            ConfigurationUpdated()
        End If
        Dia.Dispose()
        Dia = Nothing
    End Sub

    ''' <summary>
    ''' Only ConfigurationSettings is handled; any other panel value does nothing.
    ''' </summary>
    Friend Sub ShowDialog(ByVal e As UIApplication.EnumUIPanels)

        Select Case e
            Case UIApplication.EnumUIPanels.ConfigurationSettings
                ShowConfigurationSettings()
        End Select
    End Sub

    Friend Sub LogOut(ByVal e As UIApplication.EnumLogOutReason)
        RaiseEvent OnLogOut(e)
    End Sub

    ''' <summary>
    ''' Starts the session in a set order: the master first so its Applications exist, then the
    ''' event sources, the wait cursor, the visual sections, the timers and background data loading,
    ''' and finally the pre-trade disclosure and auto-save.
    ''' </summary>
    Friend Sub Login(ByVal e As LoginInfo)
        '[1]
        ' ======================================== Initial ALL Application Process ===============================================
        Master.Start(e)

        ' Assigning these WithEvents fields is what connects the _UI, _IO and _Messaging handlers;
        ' they must follow Master.Start because Applications is populated there.
        _UI = Master.Applications.UI
        _IO = Master.Applications.IO
        _Messaging = Master.Applications.Messaging

        _UI.ShowLongWait()

        SectionHeader1.Start(Master)

        '[2]
        Workspace1.Start(Master)
        AlertSystemUI1.Start(Master)
        '== 1. page tilte
        '== 2. Mode of Header
        SectionHeader1.HeaderDisplayMode = Master.Applications.IO("HeaderDisplayMode", 1)

        ' Hours, minutes and seconds give a 15-minute interval, the same window the tick uses to
        ' decide on a keep-alive.
        TimerDataProc.Interval = New TimeSpan(0, 0, 15, 0)
        TimerDataProc.Start()
        MainBackgroundWorker.WorkerSupportsCancellation = True
        ' The worker waits 5 seconds on a background thread before starting the data provider, so
        ' login returns without waiting for data loading.
        MainBackgroundWorker.RunWorkerAsync()

        ' The wait cursor is hidden before the disclosure dialog, so the user is not shown a busy
        ' cursor while it is open.
        _UI.HideLongWait()

        Dim PreTradeInfo = Master.PrimaryProvider.GetPreTradeDisclosureInfo
        If PreTradeInfo IsNot Nothing Then
            ' When compliance is required, anything other than acceptance logs the session off;
            ' with no info or no requirement the session continues.
            If PreTradeInfo.RequiresCompliance Then
                Dim result = ShowPreTradeDisclosureInfo(PreTradeInfo)
                If result = Forms.DialogResult.Yes Or result = Forms.DialogResult.OK Then
                    '
                    ' user is select agreee
                    '
                Else
                    LogOffANdUnlockSession()
                End If
            End If
        End If

        ' Auto-save starts only after the disclosure step.
        AutoSaveSettings()

    End Sub
    ''' <summary>
    ''' Converts the WPF dialog's nullable Boolean to a Forms result: True becomes Yes, and False or
    ''' Nothing becomes No.
    ''' </summary>
    Public Function ShowPreTradeDisclosureInfo(ByVal PreInfo As PreTradeDisclosureInfo) As Windows.Forms.DialogResult
        Dim dialog As New PreTradeDisclosureDialog
        Dim ret As Windows.Forms.DialogResult
        If dialog.ShowDialog(PreInfo) = True Then
            ret = Forms.DialogResult.Yes
        Else
            ret = Forms.DialogResult.No
        End If

        Return ret
    End Function
    ''' <summary>
    ''' Sizes the workspace to the new window size using its canvas offsets; a very small window can
    ''' yield a negative size, whose exception is swallowed.
    ''' </summary>
    Private Sub MainUI_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        '
        ' Not sure this hack solution will help with ui display issues, but it will avoid the Exception when the user resized the window to be very small
        '
        Try
            With Workspace1
                ' Widens by twice the absolute left offset, e.g. width 1000 with left -5 gives
                ' 1010.
                .Width = e.NewSize.Width + Math.Abs(Canvas.GetLeft(Workspace1) * 2)
                ' Height is the new height less the top offset plus 6, e.g. 800 with top 30 gives
                ' 776; a 20-pixel-high window would give -4 and throw, which the Catch ignores.
                .Height = e.NewSize.Height - Canvas.GetTop(Workspace1) + 6
            End With
        Catch ex As Exception

        End Try
        ' Outside the Try so the header always follows the window width even when the workspace
        ' resize fails.
        SectionHeader1.Width = e.NewSize.Width
    End Sub
    '********************************************************************************************************************
    ' Methods - Clock Event (update time, data and alerts everyminutes)
    '********************************************************************************************************************
    Private Sub TimerDataProc_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerDataProc.Tick
        Try
            TimerDataProc.Dispatcher.BeginInvoke(New Action(Sub()
                                                                ' Sends a keep-alive only when the last one is more
                                                                ' than 15 minutes old; e.g. constructed at 10:00,
                                                                ' first tick at 10:16 sends one and stamps 10:16.
                                                                If SessionLastActive < Now.AddMinutes(-15) Then
                                                                    NotifyUserAlive()
                                                                    SessionLastActive = Now
                                                                End If

                                                            End Sub))
        Catch
        End Try

    End Sub
    '********************************************************************************************************************
    ' Methods - Go to the next transaction from the user
    '********************************************************************************************************************
    Private WithEvents MainBackgroundWorker As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' WithEvents so OnUpdateData is handled once the lazily created engine is assigned.
    ''' </summary>
    Private WithEvents _DataProviderProcessor As garleDor.DataProvider.DataProviderProcessorEngine
    ''' <summary>
    ''' Creates the engine on first access with the current master and reuses it afterwards.
    ''' </summary>
    Friend ReadOnly Property DataProviderProcessor As garleDor.DataProvider.DataProviderProcessorEngine
        Get
            If _DataProviderProcessor Is Nothing Then _DataProviderProcessor = New garleDor.DataProvider.DataProviderProcessorEngine(Master)
            Return _DataProviderProcessor
        End Get
    End Property
    ''' <summary>
    ''' Runs on a thread-pool thread; the cancellation flag set on log-off is not checked during the
    ''' sleep or the start.
    ''' </summary>
    Private Sub b_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles MainBackgroundWorker.DoWork
        System.Threading.Thread.Sleep(New TimeSpan(0, 0, 5))
        DataProviderProcessor.Start()
    End Sub


    '********************************************************************************************************************
    ' Methods - Configuration Setting has been updated.
    '********************************************************************************************************************
    Private Sub ConfigurationUpdated()

        SectionHeader1.ConfigurationChanged()

    End Sub
    '********************************************************************************************************************
    ' Methods - Object Removal
    '********************************************************************************************************************
    Private disposed As Boolean
    ''' <summary>
    ''' Runs once; later calls only set the flag again. Timers are stopped before the controls they
    ''' update are disposed.
    ''' </summary>
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                '
                ' Stop Data Engine adn all processes
                '
                TimerDataProc.Stop()
                AutoSave.Stop()
                '
                ' Dispose all objects
                '
                SectionHeader1.Dispose()

                Workspace1.Dispose()
                _Grid_Container.Children.Clear()
                ' This field is Shared, so every MainUI instance loses the manager here.
                LinkHeaderEventManager = Nothing


                AlertSystemUI1.Dispose()

                SessionLastActive = Nothing

                ' Clearing WithEvents fields also detaches their Tick handlers.
                TimerDataProc = Nothing
                AutoSave = Nothing
                '
                ' Close the service clients.
                '
                CloseServiceClients()
                _Master = Nothing
            End If
        End If
        Me.disposed = True
    End Sub
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Completion of the logout sent by CloseServiceClients: the SOAP client is aborted and
    ''' dropped, then the main window closes; any error here is ignored.
    ''' </summary>
    Private Sub _TradeDeskService_LogOutCompleted(ByVal sender As Object, ByVal e As garleDor.TradeDeskWS.LogOutCompletedEventArgs) Handles _TradeDeskService.LogOutCompleted
        Try
            If _TradeDeskService IsNot Nothing Then
                _TradeDeskService.Abort()
                _TradeDeskService = Nothing
            End If

            If Application.Current.MainWindow IsNot Nothing Then
                Application.Current.MainWindow.Close()
            End If
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Saves only when the master reports unsaved layout changes; this path does not clear the
    ''' dirty flag itself.
    ''' </summary>
    Private Sub AutoSave_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles AutoSave.Tick
        If Master.LayoutIsDirty Then
            Master.Applications.IO.SaveLayout()
        End If

    End Sub

    ''' <summary>
    ''' Sends the email on the UI dispatcher; on success it reports completion through the same
    ''' Messaging method the web service completion uses, so both paths end alike.
    ''' </summary>
    Private Sub _Messaging_OnSendEmail(ByVal _From As String, ByVal To1 As String, ByVal Subject As String, ByVal Message As String, ByVal uid As String) Handles _Messaging.OnSendEmail
        Dispatcher.BeginInvoke(Sub()
                                   If Master.Applications.Messaging.SendText(_From, To1, Subject, Message) Then
                                       ' Builds completion args with result True, no error, not
                                       ' cancelled, and the uid as user state so the sender can
                                       ' match the reply.
                                       Master.Applications.Messaging.SendTextMessageCompleted(Nothing, New garleDor.TradeDeskWS.SendTextMessageCompletedEventArgs(New Object() {True}, Nothing, False, uid))
                                   End If
                               End Sub)

    End Sub
    ''' <summary>
    ''' Every notification re-registers the session before sending, and the first one also creates
    ''' the broadcast client.
    ''' </summary>
    Private Sub _Messaging_OnSendMessageToServer(ByVal eventData As Webservices.EventDataType) Handles _Messaging.OnSendMessageToServer

        Dispatcher.BeginInvoke(Sub()
                                   TradeDeskWS_WCF_Client.RegisterClient(Master.SessionID)
                                   TradeDeskWS_WCF_Client.NotifyServer(eventData)
                               End Sub)
    End Sub
    Private Sub _TradeDeskService_SendTextMessageCompleted(ByVal sender As Object, ByVal e As garleDor.TradeDeskWS.SendTextMessageCompletedEventArgs) Handles _TradeDeskService.SendTextMessageCompleted
        Master.Applications.Messaging.SendTextMessageCompleted(sender, e)
    End Sub

    ''' <summary>
    ''' Stops background data work: cancels the worker, cancels engine processes and disposes the
    ''' engine.
    ''' </summary>
    Private Sub _UI_OnLogOut(ByVal e As UIApplication.EnumLogOutReason) Handles _UI.OnLogOut

        MainBackgroundWorker.CancelAsync()
        DataProviderProcessor.CancelProcesses()
        DataProviderProcessor.Dispose()

    End Sub

    Private Sub _UI_OnSHowAboutBox() Handles _UI.OnSHowAboutBox
        ShowAboutMe()
    End Sub

    ''' <summary>
    ''' Dispatches toolbar commands; exit and robot toggling ask for confirmation first.
    ''' </summary>
    Private Sub _Master_OnDoCommand(ByVal e As ToolbarCommand.Commands) Handles _Master.OnDoCommand
        Select Case e
            Case ToolbarCommand.Commands.ExitProgram
                If MessagePlusBox.Show("Log-Off Workspace. Are you sure?", "", MessageBoxButton.OKCancel) = MessageBoxResult.OK Then
                    ' On confirmed exit the layout is saved only if save-on-exit is configured and
                    ' there are changes; the flag is cleared before saving.
                    If Master.Applications.Config.Layout.AutoSaveLayoutOnExit And Master.LayoutIsDirty Then
                        Master.LayoutIsDirty = False
                        Master.Applications.IO.SaveLayout()
                    End If
                    Master.LogOffANdUnlockSession()
                End If
            Case ToolbarCommand.Commands.SettingsPreferences
                ShowDialog(UIApplication.EnumUIPanels.ConfigurationSettings)
            Case ToolbarCommand.Commands.ResetPracticeOrders
                Master.Applications.Order.ClearPracticeOrdersByUI(Me)
            Case ToolbarCommand.Commands.ToggleRobotSystem
                Dim res As Boolean
                ' The prompt wording follows the current robot state, and the toggle happens only
                ' on OK.
                If A.MasterHolder.GetMaster.Applications.Config.Robot.RobotTradingIsEnabled Then
                    res = MessagePlusBox.Show("Stop Robot Trading System?", "", MessageBoxButton.OKCancel) = MessageBoxResult.OK
                Else
                    res = MessagePlusBox.Show("Start Robot Trading System?", "", MessageBoxButton.OKCancel) = MessageBoxResult.OK
                End If

                If res Then A.MasterHolder.GetMaster.Applications.Config.Robot.ToggleRobotTrading()

        End Select

    End Sub


    ''' <summary>
    ''' Closes only clients that already exist, checking the backing fields so no client is created
    ''' just to be closed; each client has its own Try so a failure on one does not skip the other.
    ''' </summary>
    Private Sub CloseServiceClients()
        Try
            If _TradeDeskService IsNot Nothing Then
                ' Logout is asynchronous; LogOutCompleted later aborts this client and closes the
                ' main window.
                TradeDeskService.LogOutAsync(Master.CurrentUser.ItemGUID)
            End If
        Catch
            '
            ' Sometimes due to bad network connection we are not able to connect to WS and threw execption
            '
        End Try
        Try
            If _TradeDeskWS_WCF IsNot Nothing Then
                ' The session is unregistered before the duplex client is aborted and dropped.
                TradeDeskWS_WCF_Client.UnRegisterClient(Master.SessionID)
                TradeDeskWS_WCF_Client.Abort()
                _TradeDeskWS_WCF = Nothing
            End If

        Catch
            '
            ' Sometimes due to bad network connection we are not able to connect to WS and threw execption
            '
        End Try
    End Sub

    Public Sub LogOffANdUnlockSession()
        Master.LogOffANdUnlockSession()
    End Sub
    ''' <summary>
    ''' Closes both service clients, then tells listeners the user ended the session.
    ''' </summary>
    Private Sub _Master_OnLogOffANdUnlockSession() Handles _Master.OnLogOffANdUnlockSession
        CloseServiceClients()
        RaiseEvent OnLogOut(UIApplication.EnumLogOutReason.SessionExitedByUser)
    End Sub

    ''' <summary>
    ''' Resizes the row 0 heights of the section and header grids for the header mode, using 25
    ''' pixels as the collapsed height.
    ''' </summary>
    Private Sub _UI_OnHeaderDisplayModeChanged(ByVal Mode As Header.ENumHeaderDisplayMode) Handles SectionHeader1.OnHeaderDisplayModeChanged
        Dim Height As Integer = 25
        Select Case Mode

            Case Header.ENumHeaderDisplayMode.Collasped_Closed
                '[1]- closed to collaspe
                _Grid_SectionUI.RowDefinitions(0).Height = New System.Windows.GridLength(Height)
                ' Collapsed: both rows shrink to 25, so the workspace moves up under the thin
                ' header.
                _Grid_HeaderUI.RowDefinitions(0).Height = New System.Windows.GridLength(Height)

            Case Header.ENumHeaderDisplayMode.Collasped_Open
                ' Open a panel from collaspe
                _Grid_HeaderUI.RowDefinitions(0).Height = New System.Windows.GridLength(UserControlHeight)

            Case Header.ENumHeaderDisplayMode.Expanded
                ' Expanded: both rows return to full height and the workspace starts below the
                ' header.
                _Grid_SectionUI.RowDefinitions(0).Height = New System.Windows.GridLength(UserControlHeight)
                _Grid_HeaderUI.RowDefinitions(0).Height = New System.Windows.GridLength(UserControlHeight)
        End Select

    End Sub



    ''' <summary>
    ''' One tip window is created on first use and reused for later messages.
    ''' </summary>
    Private Sub _UI_OnShowQuickTipWindow(ByVal Message As String) Handles _UI.OnShowQuickTipWindow
        If QUickTipWIn Is Nothing Then
            QUickTipWIn = New QuickTipWindow
        End If
        QUickTipWIn.Show(Message)
    End Sub
    Private Sub _UI_OnUICommand(ByVal e As UIApplication.EnumUICommand) Handles _UI.OnUICommand
        Select Case e
            Case UIApplication.EnumUICommand.LongWait_ON
                Mouse.SetCursor(Cursors.Wait)
                Mouse.UpdateCursor()
            Case UIApplication.EnumUICommand.LongWait_OFF
                Mouse.SetCursor(Cursors.Arrow)
                Mouse.UpdateCursor()
        End Select
    End Sub
    Private Sub _IO_OnLoadLayoutBegin() Handles _IO.OnLoadLayoutBegin
        _UI.ShowLongWait()
    End Sub
    Private Sub _IO_OnLoadLayoutComplete() Handles _IO.OnLoadLayoutComplete
        _UI.HideLongWait()
    End Sub

    ''' <summary>
    ''' Closing is cancelled and the window hidden instead, so the cached instance stays usable for
    ''' the next tip.
    ''' </summary>
    Private Sub QUickTipWIn_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles QUickTipWIn.Closing
        e.Cancel = True
        QUickTipWIn.Topmost = False
        QUickTipWIn.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' The title is set through the dispatcher so the main window is changed on its own thread.
    ''' </summary>
    Private Sub _Master_OnPageTitleChange(ByVal Title As String) Handles _Master.OnPageTitleChange
        Dispatcher.BeginInvoke(Sub()
                                   System.Windows.Application.Current.MainWindow.Title = Title
                               End Sub)
    End Sub

    ''' <summary>
    ''' Updates from the engine are queued to the dispatcher, and the sender is passed on to the
    ''' data manager as the update payload.
    ''' </summary>
    Private Sub _DataProviderProcessor_OnUpdateData(ByVal sender As Object) Handles _DataProviderProcessor.OnUpdateData
        Dispatcher.BeginInvoke(Sub()
                                   Master.DataManager.Update(sender)
                               End Sub)

    End Sub
End Class
