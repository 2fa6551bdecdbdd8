Option Strict On
Imports garleDor.Data.DataContainers, garleDor.Core

Namespace Core

    <Serializable()> Public NotInheritable Class LicApplication
        Inherits BaseApplication
        ''' <summary>
        ''' Receives the master application and passes it to the base class; this class keeps no
        ''' other reference to it.
        ''' </summary>
        Sub New(ByVal e As MasterApplication)
            MyBase.New(e)
        End Sub
        ''' <summary>
        ''' The numeric values set the tier order, so every access check is a plain integer
        ''' comparison. A licence piece only counts when its value times ten matches one of these
        ''' numbers.
        ''' </summary>
        Public Enum EnumLicenseTypes
            NONE = 0
            Practice_101_Brokerless = 500
            Practice = 1000
            Active = 2000
            Vision = 3000
            Robot = 4000
            Max = 5000
            Trade_Pit = 6000
        End Enum
        'Default value of LicenseLevel
        Private LicenseLevel As EnumLicenseTypes = EnumLicenseTypes.Practice_101_Brokerless
        Friend ReadOnly Property LicenseTitle() As String
            Get
                ' Underscores become spaces, so Practice_101_Brokerless shows as "Practice 101
                ' Brokerless" and Trade_Pit as "Trade Pit".
                Return (Me.LicenseLevel.ToString).Replace("_", " ")
            End Get
        End Property
        ''' <summary>
        ''' Derives the highest licence tier from the serial number and copies the advisor account
        ''' count. It must run before any HasAccess or Is* check, otherwise those checks see only
        ''' the default level.
        ''' </summary>
        Friend Sub License(ByVal e As garleDor.Abstracts.LoginInfo)
            ' "ION" is removed everywhere in the serial and the rest is split on commas. For
            ' example, "ION100,200" becomes the pieces "100" and "200".
            Dim Licenses() As String = e.AccountInfo.SerialNumber.Replace("ION", "").Split(","c)
            Dim currentLevel As Integer = 0
            ' Resetting first means a second call cannot keep a higher tier from an earlier login.
            Me.LicenseLevel = EnumLicenseTypes.Practice_101_Brokerless
            For Each L As String In Licenses
                ' A "0" is appended before converting, so "100" becomes 1000 (Practice) and "200"
                ' becomes 2000 (Active). An empty piece becomes 0 and is ignored. A non-numeric
                ' piece makes CInt throw, and the caller in Start does not catch that.
                currentLevel = CInt(L & "0")
                Select Case currentLevel
                    ' NONE is not listed, so a 0 can never lower or set the level. Values that
                    ' match no tier, such as 1230, are skipped silently.
                    Case EnumLicenseTypes.Practice_101_Brokerless, EnumLicenseTypes.Practice, EnumLicenseTypes.Active, EnumLicenseTypes.Vision, EnumLicenseTypes.Robot, EnumLicenseTypes.Max, EnumLicenseTypes.Trade_Pit
                        ' Taking the maximum makes the order of the pieces irrelevant. With
                        ' "100,200" the result is Active whichever piece comes first.
                        Me.LicenseLevel = CType(Math.Max(currentLevel, Me.LicenseLevel), EnumLicenseTypes)
                End Select
            Next
            Me.AdvisorAccounts = e.AccountInfo.AdvisorAccounts

            e = Nothing
        End Sub

        ''' <summary>
        ''' Robot requests go through IsAtLeastRobot. Every other tier falls out of the Select and
        ''' uses the ordinary numeric comparison.
        ''' </summary>
        Friend Function HasAccessSpecialConditions(ByVal e As EnumLicenseTypes) As Boolean
            Select Case e
                Case EnumLicenseTypes.Robot
                    'only access to our robot when we are on robot plan
                    'at least robot
                    Return Me.IsAtLeastRobot
                Case Else
                    'all versions have access to the rest of the workspace.

            End Select
            Return HasAccess(e)
        End Function
        Friend Function HasAccess(ByVal e As EnumLicenseTypes) As Boolean
            ' A request is granted when its tier value is at or below the current level. At Vision
            ' (3000), Active (2000) is granted and Robot (4000) is refused. NONE (0) is always
            ' granted.
            Return CInt(e) <= CInt(Me.LicenseLevel)
        End Function
        Friend Function IsAtLeastActiveTrader() As Boolean
            Return HasAccess(EnumLicenseTypes.Active)
        End Function
        Friend Function IsAtLeastVision() As Boolean
            Return HasAccess(EnumLicenseTypes.Vision)
        End Function
        ''' <summary>
        ''' This is exact equality, unlike IsAtLeastRobot, so a Max or Trade_Pit holder gets False
        ''' here.
        ''' </summary>
        Friend Function IsRobot() As Boolean
            Return Me.LicenseLevel = EnumLicenseTypes.Robot
        End Function
        Friend Function IsAtLeastRobot() As Boolean
            Return HasAccess(EnumLicenseTypes.Robot)
        End Function
        Friend Function IsAtLeastMax() As Boolean
            Return HasAccess(EnumLicenseTypes.Max)
        End Function
        Public Function IsAtLeastTradePit() As Boolean
            Return HasAccess(EnumLicenseTypes.Trade_Pit)
        End Function
        Friend Function IsAtLeastPracticeBrokerless() As Boolean
            Return HasAccess(EnumLicenseTypes.Practice_101_Brokerless)
        End Function
        Friend Function IsAtLeastPractice() As Boolean
            Return HasAccess(EnumLicenseTypes.Practice)
        End Function
        ''' <summary>
        ''' Exact match only; an Active holder is not IsPractice even though IsAtLeastPractice is
        ''' True.
        ''' </summary>
        Friend Function IsPractice() As Boolean
            Return Me.LicenseLevel = EnumLicenseTypes.Practice
        End Function
        Friend Function IsPracticeBrokerless() As Boolean
            Return Me.LicenseLevel = EnumLicenseTypes.Practice_101_Brokerless
        End Function
        ''' <summary>
        ''' Filled from the login's account info during License; it stays 0 until then.
        ''' </summary>
        Public AdvisorAccounts As Integer

    End Class
    ''' <summary>
    ''' Central hub that lazily creates the shared services, each receiving this instance, and
    ''' re-raises UI actions as its own events for the host to handle. Start must run first, because
    ''' it sets HostSource and licensing.
    ''' </summary>
    <Serializable()> Public NotInheritable Class MasterApplication
        Implements garleDor.Interfaces.IDataSourceContext
        Sub New()
        End Sub
        Private _Applications As Applications
        Private _Tools As garleDor.Tools.ToolSet
        Public Enum CommandRoute
            Home
            TradeWorkSpace
            Analysis
        End Enum
        ''' <summary>
        ''' Title changes on this layout are handled by CurrentLayoutTitleChange, which refreshes
        ''' the page title and saves the layout name.
        ''' </summary>
        Public WithEvents CurrentLayout As New garleDor.Abstracts.Layout
        Public Event OnStartComplete()
        Private WithEvents _DataManager As DataPoolManager
        Private _CurrentUser As New garleDor.Abstracts.Member


        Public HostSource As Uri

        Public Event OnTestMessage()

        Public Event OnDoCommand(ByVal e As ToolbarCommand.Commands)
        Public Event OnSetActiveWorkspaceWindow(e As WorkSpace.EnumWorkspaceWindow)
        Public Event OnLogOffANdUnlockSession()
        Public Event OnDoRoutedCommand(r As CommandRoute, e As String)
        Public Event OnPageTitleChange(p1 As String)

        Public Property DebugMode As Boolean = False

        ''' <summary>
        ''' Gets current host with its scheme
        ''' </summary>
        ''' <returns></returns>
        Public Function GetHost() As String
            ' Keeps only the scheme, host and port, lower-cased, and drops the path and query.
            ' HostSource is set in Start, so calling this earlier throws.
            Return Me.HostSource.GetLeftPart(UriPartial.Authority).ToLower
        End Function

        'session id for advisor dashboard part
        Private _SessionID As String
        ReadOnly Property SessionID As String
            Get
                ' A VB string compared with Nothing is also equal when it is empty. The GUID is
                ' made on first read and then kept for this instance's lifetime.
                If Me._SessionID = Nothing Then
                    Me._SessionID = System.Guid.NewGuid.ToString
                End If
                Return Me._SessionID
            End Get
        End Property

        Public Event OnTitleChange(ByVal t As String)

        Public Property LayoutIsDirty As Boolean
        Friend Sub ChangeTitle(ByVal t As String)
            RaiseEvent OnTitleChange(t)
        End Sub

        Public Event OnReportStatus(ByVal t As String)


        Friend WithEvents Commands As New ToolbarCommand

        Friend Sub ClearStatus()
            ' Clearing is just a status report of Nothing, so listeners must accept a null
            ' message.
            Me.ReportStatus(Nothing)
        End Sub
        Friend Sub ReportStatus(ByVal t As String)
            RaiseEvent OnReportStatus(t)
        End Sub
        Friend Sub TestMessage()
            RaiseEvent OnTestMessage()
        End Sub
        Friend ReadOnly Property ActiveProviders As New garleDor.DataProvider.Providers
        Private _ActiveDatabaseProviders As garleDor.DataProvider.DatabaseProviders
        ''' <summary>
        ''' Created on first access, so callers never receive Nothing.
        ''' </summary>
        Friend ReadOnly Property ActiveDatabaseProviders As garleDor.DataProvider.DatabaseProviders
            Get
                If Me._ActiveDatabaseProviders Is Nothing Then
                    Me._ActiveDatabaseProviders = New garleDor.DataProvider.DatabaseProviders
                End If
                Return Me._ActiveDatabaseProviders
            End Get
        End Property

        Public ReadOnly Property PrimaryDatabase As garleDor.Provider.DatabaseProvider
            Get
                Return Me.ActiveDatabaseProviders.PrimaryProvider
            End Get
        End Property
        Public ReadOnly Property PrimaryProvider As garleDor.Provider.Broker
            Get
                ' Reads the backing field of the auto-implemented ActiveProviders property, which
                ' is created with the object.
                Return Me._ActiveProviders.PrimaryProvider
            End Get
        End Property

        Public ReadOnly Property CurrentUser As garleDor.Abstracts.Member
            Get
                Return Me._CurrentUser
            End Get
        End Property
        Public ReadOnly Property DataManager As DataPoolManager
            Get
                ' Created lazily with this instance as its owner; handlers for its events are
                ' attached through WithEvents.
                If Me._DataManager Is Nothing Then
                    Me._DataManager = New DataPoolManager(Me)
                End If
                Return Me._DataManager
            End Get
        End Property


        Friend AppTitle As String = "garleDor : Professional Trading Workspace"

        Friend ActiveWindowCorrds As System.Windows.Rect

        Public Function IsLocalURI() As Boolean
            ' This is a substring test on the whole URI, so "localhost" appearing in the path or
            ' query also returns True.
            Return Me.HostSource.AbsoluteUri.Contains("localhost")
        End Function





        Public ReadOnly Property Tools As garleDor.Tools.ToolSet
            Get
                If Me._Tools Is Nothing Then
                    Me._Tools = New garleDor.Tools.ToolSet
                End If

                Return Me._Tools
            End Get
        End Property
        Public ReadOnly Property Applications As Applications
            Get
                ' Created on first use and given this instance. ShutDown, Start and licensing all
                ' reach the sub-applications through here.
                If Me._Applications Is Nothing Then Me._Applications = New Applications(Me)
                Return Me._Applications
            End Get
        End Property



        ''' <summary>
        ''' Any exception from the sub-applications is swallowed, so callers cannot tell whether
        ''' shutdown succeeded.
        ''' </summary>
        Public Sub ShutDown()
            'When we have security in place we must save this on a db.

            'When this is wpf then we can just exit the app.
            Try
                Me.Applications.ShutDown()
            Catch ex As Exception
                'log somewhere
            End Try

        End Sub
        Friend Sub Start(ByVal e As garleDor.Abstracts.LoginInfo)
            'when we have security in place this will be a call that can definetly be spoofed or data removed
            'this should be saved to a secret key on this server.
            Me.HostSource = garleDor.Tools.ToolSet.GetCurrentUri

            ' If providers or user details fail to load, the user is logged out and Start returns
            ' early. Licensing, layout restore, Applications.Start and OnStartComplete then never
            ' happen.
            Try
                With Me.ActiveProviders

                    .From(e.ProvidersInfo, Me)
                    ' The provider with GUID "0" from the application's provider list is always
                    ' added after those described in the login info.
                    .Add(Me.Applications.Providers.GetByGUID("0"))

                End With
                With Me.CurrentUser
                    .ItemGUID = e.User.ItemGUID
                    .ID = e.User.ID
                    .EmailAddress = e.AccountInfo.Email
                    .FirstName = e.AccountInfo.FirstName
                    .LastName = e.AccountInfo.LastName
                End With
            Catch ex As Exception
                'failed to load user must log out
                'go to login page with session token info lost maybe login cookie is saved
                Me.Applications.UI.LogOut(UIApplication.EnumLogOutReason.InvalidQueryStringProbaly)
                Exit Sub
            End Try
            ' Licensing runs outside the Try, so a bad serial number throws to the caller instead
            ' of logging out.
            Me.Applications.LIC.License(e)
            ' Restores the layout title that CurrentLayoutTitleChange saved under the same
            ' "LastOpenLayout" key.
            Me.CurrentLayout.Title = (Me.Applications.IO("LastOpenLayout", Nothing))
            Me.SetTitle()
            Me.Applications.Start()
            ' Raised only after the sub-applications have started, so listeners can rely on
            ' licensing and the layout title being set.
            RaiseEvent OnStartComplete()
        End Sub
        Private Sub SetTitle()
            ' The page title is formed as AppTitle, then " - ", then the layout title.
            RaiseEvent OnPageTitleChange(Me.AppTitle & " - " & Me.CurrentLayout.Title)
        End Sub
        Private Sub CurrentLayoutTitleChange() Handles CurrentLayout.OnTitleChange
            Me.SetTitle()
            With Me.Applications.IO
                ' Persisting here is what lets the next Start reopen the same layout name.
                .AppSetting("LastOpenLayout") = Me.CurrentLayout.Title
            End With
        End Sub

        Private Sub Commands_DoCommand(ByVal A As ToolbarCommand.Commands) Handles Commands.OnDoCommand
            ' Re-raises toolbar commands so hosts only need to subscribe to this class.
            RaiseEvent OnDoCommand(A)
        End Sub


        Public Sub SetActiveWorkspaceWindow(ByVal e As WorkSpace.EnumWorkspaceWindow)
            RaiseEvent OnSetActiveWorkspaceWindow(e)
        End Sub
        Public Sub LogOffANdUnlockSession()
            RaiseEvent OnLogOffANdUnlockSession()
        End Sub

        Public Sub DoRoutedCommand(r As CommandRoute, e As String)
            RaiseEvent OnDoRoutedCommand(r, e)
        End Sub

        Private _DataSourceContext As Data.DataSourceContext
        Public ReadOnly Property DataSourceContext As Data.DataSourceContext Implements Interfaces.IDataSourceContext.DataSourceContext
            Get
                If Me._DataSourceContext Is Nothing Then Me._DataSourceContext = New Data.DataSourceContext
                Return Me._DataSourceContext
            End Get
        End Property
        Public ReadOnly Property DataSourceRoute As Addin.AddInDataApplication.EnumDataSourceRoute Implements Interfaces.IDataSourceContext.DataSourceRoute
            Get
                ' Without creating the context, this returns Nothing, which for an enum is its
                ' zero value.
                If Me._DataSourceContext Is Nothing Then Return Nothing
                Return Me._DataSourceContext.Route
            End Get
        End Property

        Public Function GetCurrentTime() As Date
            ' False selects market time; on the Internet route that is the value from
            ' MarketMath.TimeEST.
            Return Me.GetCurrentTime(Me.DataSourceRoute, False)
        End Function
        Public Function GetCurrentTimeOnMyComputer() As Date
            Return Me.GetCurrentTime(Me.DataSourceRoute, True)
        End Function

        ''' <summary>
        ''' On the Internet route this returns either the local clock or market time. On BackTest it
        ''' returns the running back test's clock and ignores IsMyComputerTime. Any other route
        ''' leaves the Select without a Return, so the function yields the default Date value.
        ''' </summary>
        Public Function GetCurrentTime(ByVal r As Addin.AddInDataApplication.EnumDataSourceRoute, ByVal IsMyComputerTime As Boolean) As Date
            Select Case r
                Case Addin.AddInDataApplication.EnumDataSourceRoute.Internet
                    Return If(IsMyComputerTime, Now, garleDor.Abstracts.MarketMath.TimeEST())

                Case Addin.AddInDataApplication.EnumDataSourceRoute.BackTest
                    'return backtesttime
                    Return Me.Applications.BackTest.CurrentBackTest.CurrentTime
            End Select

        End Function
        Public Function GetRealMaster(ByVal CurrentContext As Addin.AddInDataApplication.EnumDataSourceRoute) As MasterApplication
            Select Case CurrentContext
                Case Addin.AddInDataApplication.EnumDataSourceRoute.Internet
                    Return Me
                Case Else
            End Select
            ' Every route other than Internet resolves to the back test's RealMaster, so back-test
            ' code can reach the live instance.
            Return Me.Applications.BackTest.RealMaster
        End Function

        Public Function CanSavePracticeData() As Boolean
            ' Only the Internet route may save practice data; back-test and all other routes
            ' return False.
            Select Case Me.DataSourceRoute
                Case Addin.AddInDataApplication.EnumDataSourceRoute.Internet
                    Return True
                Case Else
                    Return False
            End Select
        End Function
    End Class

End Namespace
