' Holds the program's sub-applications. Each one is created on the first read of its property,
' bound to the same MasterApplication, and cached in a private field. Start and ShutDown run a
' fixed set of them in order, while Messaging, Alerts, Calendar, News and Robot start themselves
' when first created. ProcessBackGroundService routes a service subtype to the matching
' sub-application's background pass, and ProcessForegroundServices runs the periodic order, alert
' and email work.
Imports garleDor.UI
Imports garleDor.Data
Imports garleDor.Provider
Imports garleDor.Abstracts
Imports garleDor.Scripting
Imports garleDor.Addin
Namespace Core

    <Serializable()> Public NotInheritable Class Applications
        Inherits BaseApplication

        Sub New(ByVal e As Core.MasterApplication)
            MyBase.New(e)
        End Sub

        ''' <summary>
        ''' Each backing field stays Nothing until its property is first read. The property then
        ''' creates and caches the instance, so later reads return the same object.
        ''' </summary>
        Private _UI As UIApplication
        Private _IO As IOApplication
        Private _Config As ConfigApplication
        Private _LIC As LicApplication
        Private _Order As OrderApplication
        Private _DAtabase As DatabaseApplication
        Private _Account As AccountApplication
        Private _Linx As LinxApplication
        Private _SystemInfo As SystemInfoApplication
        Private _Monitor As MonitorApplication
        Private _Permissions As PermissionsApplication
        Private _Provider As ProviderApplication
        Private _Formulas As FormulasApplication
        Private _AIRS As AIRS.AIRS_RootApplication
        Private _SentimentBuilder As SentimentBuilderApplication
        Private _BackTest As BackTestApplication
        Private _Strategy As StrategyApplication
        Private _Scripting As ScriptingApplication
        Private _Data As DataApplication

        Private _Media As MediaApplication
        Private _Messaging As MessagingApplication
        Private _Alerts As AlertsApplication
        Private _Calendar As CalendarApplication
        Private _News As NewsApplication

        Private _Robot As RobotApplication
        Private _Condition As ConditionApplication

        Public ReadOnly Property Linx As LinxApplication
            Get
                If _Linx Is Nothing Then _Linx = New LinxApplication(Master)
                Return _Linx
            End Get
        End Property
        Public ReadOnly Property SystemInfo As SystemInfoApplication
            Get
                If _SystemInfo Is Nothing Then _SystemInfo = New SystemInfoApplication(Master)
                Return _SystemInfo
            End Get
        End Property
        Public ReadOnly Property Monitor As MonitorApplication
            Get
                If _Monitor Is Nothing Then _Monitor = New MonitorApplication(Master)
                Return _Monitor
            End Get
        End Property
        Public ReadOnly Property Permissions As PermissionsApplication
            Get
                ' Permissions is bound to the Permissions data store, unlike the neighbouring
                ' getters whose constructors take only Master.
                If _Permissions Is Nothing Then _Permissions = New PermissionsApplication(Master, IOApplication.EnumDataStore.Permissions)
                Return _Permissions
            End Get
        End Property
        Public ReadOnly Property Providers As ProviderApplication
            Get
                If _Provider Is Nothing Then _Provider = New ProviderApplication(Master)
                Return _Provider
            End Get
        End Property
        Public ReadOnly Property Formulas As FormulasApplication
            Get
                If _Formulas Is Nothing Then _Formulas = New FormulasApplication(Master)
                Return _Formulas
            End Get
        End Property
        Public ReadOnly Property AIRS As AIRS.AIRS_RootApplication
            Get
                If _AIRS Is Nothing Then _AIRS = New AIRS.AIRS_RootApplication(Master)
                Return _AIRS
            End Get
        End Property
        Public ReadOnly Property SentimentBuilder As SentimentBuilderApplication
            Get
                If _SentimentBuilder Is Nothing Then _SentimentBuilder = New SentimentBuilderApplication(Master)
                Return _SentimentBuilder
            End Get
        End Property
        ''' <summary>
        ''' Subtypes with no handler here, including NDR_ROBOT_Reconcile and
        ''' NDR_Calendar_Processing, fall through to a plain DataRouter for that subtype.
        ''' </summary>
        Friend Function ProcessBackGroundService(ByVal s As DataContainers.DataPoolManager.EnumServicesSubTypes) As DataContainers.DataRouter

            Select Case s
                Case DataContainers.DataPoolManager.EnumServicesSubTypes.NDR_Order_Processing

                    Return Order.ProcessBackGroundService

                Case DataContainers.DataPoolManager.EnumServicesSubTypes.NDR_ROBOT_Processing
                    ' When robot trading is disabled the Case ends without returning, so the
                    ' caller gets the plain router and this call does not create the Robot
                    ' application.
                    If Master.Applications.Config.Robot.RobotTradingIsEnabled Then
                        Return Robot.ProcessBackGroundService
                    End If

                Case DataContainers.DataPoolManager.EnumServicesSubTypes.NDR_News_Processing
                    Return News.ProcessBackGroundService

                Case DataContainers.DataPoolManager.EnumServicesSubTypes.NDR_Alerts_Processing
                    ' Reading Alerts here creates and starts the alerts application on the first
                    ' background pass if nothing else has done so.
                    Return Alerts.ProcessBackGroundService

                Case DataContainers.DataPoolManager.EnumServicesSubTypes.NDR_ROBOT_Reconcile
            End Select

            Return New DataContainers.DataRouter(s)


        End Function


        Public ReadOnly Property BackTest As BackTestApplication
            Get
                If _BackTest Is Nothing Then _BackTest = New BackTestApplication(Master)
                Return _BackTest
            End Get
        End Property
        Public ReadOnly Property Strategy As StrategyApplication
            Get
                If _Strategy Is Nothing Then _Strategy = New StrategyApplication(Master)
                Return _Strategy
            End Get
        End Property
        Public ReadOnly Property Scripting As ScriptingApplication
            Get
                If _Scripting Is Nothing Then _Scripting = New ScriptingApplication(Master)
                Return _Scripting
            End Get
        End Property
        Public ReadOnly Property Data As DataApplication
            Get
                ' Data is bound to the Info_Central store.
                If _Data Is Nothing Then _Data = New DataApplication(Master, IOApplication.EnumDataStore.Info_Central)
                Return _Data
            End Get
        End Property
        Public ReadOnly Property Media As MediaApplication
            Get
                If _Media Is Nothing Then _Media = New MediaApplication(Master)
                Return _Media
            End Get
        End Property
        Public ReadOnly Property Messaging As MessagingApplication
            Get
                ' Start is called only on creation, so it runs once per instance. Alerts,
                ' Calendar, News and Robot follow the same pattern and are absent from the Start
                ' sequence.
                If _Messaging Is Nothing Then
                    _Messaging = New MessagingApplication(Master)
                    _Messaging.Start()
                End If
                Return _Messaging
            End Get
        End Property
        Public ReadOnly Property Alerts As AlertsApplication
            Get
                If _Alerts Is Nothing Then
                    _Alerts = New AlertsApplication(Master, IOApplication.EnumDataStore.Alerts)
                    _Alerts.Start()
                End If
                Return _Alerts
            End Get
        End Property
        Public ReadOnly Property Calendar As CalendarApplication
            Get
                If _Calendar Is Nothing Then
                    _Calendar = New CalendarApplication(Master, IOApplication.EnumDataStore.Calendar)
                    _Calendar.Start()
                End If
                Return _Calendar
            End Get
        End Property

        Public ReadOnly Property News As NewsApplication
            Get
                If _News Is Nothing Then
                    _News = New NewsApplication(Master, IOApplication.EnumDataStore.News)
                    _News.Start()
                End If
                Return _News
            End Get
        End Property
        Public ReadOnly Property Robot As RobotApplication
            Get
                If _Robot Is Nothing Then
                    _Robot = New RobotApplication(Master, IOApplication.EnumDataStore.ROBOT)
                    _Robot.Start()
                End If
                Return _Robot
            End Get
        End Property

        Public ReadOnly Property Account As AccountApplication
            Get
                If _Account Is Nothing Then _Account = New AccountApplication(Master)
                Return _Account
            End Get
        End Property

        Public ReadOnly Property Database As DatabaseApplication
            Get
                If _DAtabase Is Nothing Then _DAtabase = New DatabaseApplication(Master)
                Return _DAtabase
            End Get
        End Property

        Public ReadOnly Property Order As OrderApplication
            Get
                If _Order Is Nothing Then _Order = New OrderApplication(Master)
                Return _Order
            End Get
        End Property

        ''' <summary>
        ''' Conditions is Friend while the other getters are Public, so only code in this assembly
        ''' can reach the condition application.
        ''' </summary>
        Friend ReadOnly Property Conditions As ConditionApplication
            Get
                If _Condition Is Nothing Then _Condition = New ConditionApplication(Master)
                Return _Condition
            End Get
        End Property
        Public ReadOnly Property LIC As LicApplication
            Get
                If _LIC Is Nothing Then _LIC = New LicApplication(Master)
                Return _LIC
            End Get
        End Property
        Public ReadOnly Property IO As IOApplication
            Get
                If _IO Is Nothing Then _IO = New IOApplication(Master)
                Return _IO
            End Get
        End Property
        Public ReadOnly Property Config As ConfigApplication
            Get
                If _Config Is Nothing Then
                    ' Only a LIVE master builds its own configuration. For any other route, the
                    ' Config object of the real master for that route is reused, so both masters
                    ' hold the same instance.
                    If Master.DataSourceContext.Route = AddInDataApplication.EnumDataSourceRoute.LIVE Then
                        _Config = New ConfigApplication(Master)
                    Else
                        _Config = Master.GetRealMaster(Master.DataSourceContext.Route).Applications.Config
                    End If
                End If
                Return _Config
            End Get
        End Property
        Public ReadOnly Property UI As UIApplication
            Get
                If _UI Is Nothing Then _UI = New UIApplication(Master)
                Return _UI
            End Get
        End Property
        Public Overrides Sub ShutDown()
            ' The shutdown activity is sent through Messaging before anything stops. Reading
            ' Messaging here creates and starts it if it was never used.
            Master.Applications.Messaging.AlertActivity(ActivityEvent.EnumActivityEventType.ShutDown)
            ' Only Providers, UI, IO and Scripting are shut down here; no other sub-application
            ' receives a ShutDown call from this method.
            Providers.ShutDown()
            UI.ShutDown()
            IO.ShutDown()
            Scripting.ShutDown()

        End Sub
        ''' <summary>
        ''' Config starts first in this sequence, and the startup activity is sent last, after
        ''' Order.
        ''' </summary>
        Public Overrides Sub Start()
            Config.Start()
            LIC.Start()
            Providers.Start()
            Scripting.Start()
            Conditions.Start()
            Strategy.Start()
            Media.Start()
            UI.Start()
            IO.Start()

            Account.Start()

            Linx.Start()

            Order.Start()

            ' As in ShutDown, this read of Messaging may be the one that creates and starts the
            ' messaging application.
            Master.Applications.Messaging.AlertActivity(ActivityEvent.EnumActivityEventType.Startup)
        End Sub
        Friend Sub ProcessForegroundServices()
            With Master.Applications

                ' Practice order data is processed on every pass unless the system configuration
                ' disables practice processes.
                If Not Master.Applications.Config.System.Disable_Practice_Processes Then .Order.ProcessAllPracticeData()

                ' Runs on every pass, but the alerts application only does work when a background
                ' pass has left it a pending task.
                .Alerts.ProcessForegroundServices()

                ' Queued email is sent last in each foreground pass.
                .Messaging.SendQueuedEmail()

            End With
        End Sub
    End Class
End Namespace
