' Turns application requests into UI events for a separately hosted shell, which subscribes to the
' events and does the actual showing, toggling, navigating and logging out. Each wrapper method
' just raises the matching event, so nothing happens unless a handler is attached. Start must run
' before order modifications can open the Order Entry tool, because it subscribes to the order
' application's OnModifyOrder event. ShowIndicatorSelector is the one method that builds UI
' itself: it opens a modal chart configuration window and writes the user's choices back into the
' request.
Imports garleDor.Abstracts
Imports garleDor.Core.Terminal
Imports garleDor.Addin
Imports garleDor.Arguments
Imports garleDor.Response
Imports garleDor.Interfaces

Namespace Core

''' <summary>Provides UI and Navigation level functions and controls</summary>
<Serializable()>
Public NotInheritable Class UIApplication
    Inherits BaseApplication
    Implements IAddInUIInterface

    Public Sub New(ByVal e As MasterApplication)
        MyBase.New(e)
    End Sub

    ''' <summary>
    ''' Numeric values are explicit and not contiguous: 7 and 22 through 29 are unused, and
    ''' Opinion_View = 13 is declared out of order. Persisted or compared values therefore depend on
    ''' these exact numbers, not on declaration order.
    ''' </summary>
    Public Enum EnumTools
        Order_Entry = 1
        World_Clock = 2
        Conditions_Manager = 3
        Watch_List = 4
        Account_View = 5
        Orders_View = 6
        Account_Manager = 8
        Trade_Plans = 9
        Sentiment_Builder = 10
        Pin_Action_Viewer = 11
        Robot = 12
        Intraday_View = 14
        Market_View = 15
        News_Plus = 16
        Opinion_View = 13
        Chart = 17
        Alerts = 18
        Calendar = 19
        Options_Chain = 20
        Info_Central = 21
        Order_Basic = 30
        Order_Bracketed = 31
        Script = 32
        Order_Options = 33
        Options_Builder = 34
        Order_Packaged = 35
        Order_Hedge = 36
        Top_List = 37
        Screener = 38
        OnDemandDataView_QuoteMapper = 39
    End Enum

    Public Enum EnumUIPanels
        Tools = 2
        Status_Bar = 3
        ConfigurationSettings = 4
        ToolsDialog = 5
        LayoutManager = 6
    End Enum

    Public Enum EnumUIEvent
        On_DialogOpen = 1
        On_DialogClose = 2
        On_Show_Help_Panel = 3
        On_Show_Worskpace_OrOther_Panel = 4
    End Enum

    ''' <summary>
    ''' LongWait_ON and LongWait_OFF start at 10, leaving a gap after the navigation and popup
    ''' commands.
    ''' </summary>
    Public Enum EnumUICommand
        Navigation_AddFolder = 1
        Navigation_AddLayout = 2
        Navigation_StartPage = 3
        Navigation_GarleDor = 4
        Navigation_Delete = 5
        CloseAllPopups = 6

        LongWait_ON = 10
        LongWait_OFF = 11
    End Enum

    Public Event OnAddToolWithOptions(ByVal e As garleDor.Core.UIApplication.EnumTools, ByVal options As System.Collections.Generic.Dictionary(Of String, Object))
    Public Event OnAddTool(ByVal e As garleDor.Core.UIApplication.EnumTools)

    Public Event OnStatusChange(ByVal e As String)
    Public Event OnUILoaded()
    Private _Brand As Branding


    Public Event OnShowHidePanel(ByVal e As garleDor.Core.UIApplication.EnumUIPanels, ByVal v As Windows.Visibility)
    Public Event OnTogglePanel(ByVal e As garleDor.Core.UIApplication.EnumUIPanels)

    Private _HomePageURL As String = "about:blank"

    Public Event OnUIEvent(ByVal e As garleDor.Core.UIApplication.EnumUIEvent)
    Public Event OnSHowAboutBox()
    Public Event OnAddCustomTool(ByVal Key As String)
    Public Event OnShowQuickTipWindow(ByVal Url As String)
    Public Event OnUICommand(ByVal e As garleDor.Core.UIApplication.EnumUICommand)
    Public Event OnNotifyLongWait(ByVal OnOff As Boolean)

    Public Event OnNavigateURLBrowser(ByVal e As System.Uri)

    Public Event OnLogOut(ByVal Message As EnumLogOutReason)

    ''' <summary>
    ''' Values are implicit, so UnKnown is 0 and the rest count up in declaration order; reordering
    ''' members changes their numbers.
    ''' </summary>
    Public Enum EnumLogOutReason
        UnKnown
        UserInvoked
        InvalidTokens
        InvalidMemberID
        InvalidQueryStringProbaly
        QueryStringExpired
        SessionExitedByUser
    End Enum

    Friend Sub ExecuteUIEvent(ByVal e As EnumUIEvent)
        RaiseEvent OnUIEvent(e)
    End Sub
    ''' <summary>
    ''' The long-wait indicator is signalled through OnUICommand with LongWait_ON or LongWait_OFF.
    ''' Calls are not counted, so a single HideLongWait clears any number of earlier ShowLongWait
    ''' calls.
    ''' </summary>
    Public Sub ShowLongWait()
        ExecuteUICommand(EnumUICommand.LongWait_ON)
    End Sub
    Public Sub HideLongWait()
        ExecuteUICommand(EnumUICommand.LongWait_OFF)
    End Sub

    Friend Sub CloseAllPopUps()
        ExecuteUICommand(EnumUICommand.CloseAllPopups)

    End Sub
    Friend Sub ExecuteUICommand(ByVal e As EnumUICommand)
        RaiseEvent OnUICommand(e)

    End Sub
    Friend Sub AddToolWithOptions(ByVal e As EnumTools, ByVal options As Dictionary(Of String, Object))

        RaiseEvent OnAddToolWithOptions(e, options)


    End Sub
    Friend Sub AddTool(ByVal e As EnumTools)


        RaiseEvent OnAddTool(e)
    End Sub
    ''' <summary>
    ''' Handler for the order application's OnModifyOrder event, attached in Start. It passes the
    ''' order to the Order Entry tool under the options key "Order".
    ''' </summary>
    Private Sub ShowOrderEntry(ByVal o As Order)
        Dim options As New Dictionary(Of String, Object)

        'If Client modifying an Order...
        options.Add("Order", o)

        AddToolWithOptions(EnumTools.Order_Entry, options)

        ' Clearing the variable only drops this method's reference, so handlers that kept the
        ' dictionary still hold it.
        options = Nothing
    End Sub
    ''' <summary>
    ''' An empty status clears the status bar text. Each call adds another OnModifyOrder handler, so
    ''' calling Start twice would open Order Entry twice per modification.
    ''' </summary>
    Public Overrides Sub Start()
        ReportStatus("")

        AddHandler Master.Applications.Order.OnModifyOrder, AddressOf ShowOrderEntry
    End Sub

    Friend Sub ReportStatus(ByVal e As String)
        RaiseEvent OnStatusChange(e)
    End Sub

    Friend Sub TogglePanel(ByVal e As EnumUIPanels)
        RaiseEvent OnTogglePanel(e)
    End Sub
    Friend Sub ShowHidePanel(ByVal e As EnumUIPanels, ByVal v As Windows.Visibility)
        RaiseEvent OnShowHidePanel(e, v)
    End Sub

    ''' <summary>
    ''' Created on first read and reused afterwards, so every caller shares one Branding instance.
    ''' </summary>
    Public ReadOnly Property Brand() As Branding
        Get
            If _Brand Is Nothing Then _Brand = New Branding
            Return _Brand
        End Get
    End Property


    Public Sub NavigateInternalBrowser(e As Uri) Implements IAddInUIInterface.NavigateInternalBrowser

        RaiseEvent OnNavigateURLBrowser(e)

    End Sub

    ''' <summary>
    ''' Opens the link with the operating system's default handler through Process.Start, not
    ''' through the internal browser event.
    ''' </summary>
    Friend Overloads Sub Navigate(ByVal link As String)
        Navigate(link, "_blank")
    End Sub

    Friend Overloads Sub Navigate(ByVal link As String, ByVal target As String)
        System.Diagnostics.Process.Start(link)
    End Sub

    ''' <summary>
    ''' Parameterless form used for an explicit user logout; the reason is always UserInvoked.
    ''' </summary>
    Friend Sub LogOut()
        LogOut(EnumLogOutReason.UserInvoked)
    End Sub
    Friend Sub LogOut(ByVal e As EnumLogOutReason)

        RaiseEvent OnLogOut(e)

    End Sub
    Friend Sub SendUILoadedNotice()

        RaiseEvent OnUILoaded()

    End Sub
    Public Sub ShowAbout()
        RaiseEvent OnSHowAboutBox()
    End Sub
    Public Sub AddCustomTool(ByVal Key As String)
        RaiseEvent OnAddCustomTool(Key)
    End Sub
    Public Sub ShowQuickTipWindow(ByVal Url As String)
        RaiseEvent OnShowQuickTipWindow(Url)
    End Sub



    ''' <summary>
    ''' Lets the user edit the request's add-in inputs in a modal window that is split into four
    ''' lists by add-in type. The response starts with an empty list and only gets data and an OK
    ''' result when the dialog returns True.
    ''' </summary>
    Public Function ShowIndicatorSelector(ByVal e As IndicatorSelectorRequest) As DialogResponse(Of List(Of InputAndAddinReference))

        Dim response As New DialogResponse(Of List(Of InputAndAddinReference))(New List(Of InputAndAddinReference))
        Dim w As New ChartConfigurationWindow

        With w
            .Topmost = True
            .MinWidth = 650
            .MinHeight = 500
            .WindowStyle = Windows.WindowStyle.ToolWindow
            ' The form takes its master from MasterHolder rather than from this instance's
            ' constructor argument.
            .Form.Master = MasterHolder.GetMaster
            .ResizeMode = Windows.ResizeMode.CanResizeWithGrip
            .Form.CombineSignals = False
            .Form.UseChartInterval = False
            .WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        End With

        ' DirectCast throws if an item's Addin is not an AddinClassInfoBase. Items whose type is
        ' none of the four filtered types are loaded into no list.
        LoadInputs(w.Form.StrategyPatterns, e.Solutions.Where(Function(t) DirectCast(t.Addin, AddinClassInfoBase).AddinType = AddinClassInfo.EnumAddinType.Pattern_Recognition).ToList)
        LoadInputs(w.Form.StrategySignals, e.Solutions.Where(Function(t) DirectCast(t.Addin, AddinClassInfoBase).AddinType = AddinClassInfo.EnumAddinType.Signal).ToList)
        LoadInputs(w.Form.StrategyTechnicals, e.Solutions.Where(Function(t) DirectCast(t.Addin, AddinClassInfoBase).AddinType = AddinClassInfo.EnumAddinType.Technical_Indicator).ToList)
        LoadInputs(w.Form.StrategyPriceLevels, e.Solutions.Where(Function(t) DirectCast(t.Addin, AddinClassInfoBase).AddinType = AddinClassInfo.EnumAddinType.PriceLevels).ToList)

        ' Any result other than True, including the window simply being closed, takes the Cancel
        ' branch and leaves e.Solutions untouched.
        If w.ShowDialog Then
            response.DialogResult = Windows.Forms.DialogResult.OK

            ' The request list is rebuilt in place, in the order patterns, signals, technicals,
            ' price levels. Items loaded into none of the four lists are not added back. The
            ' response returns the same list object the caller passed in.
            e.Solutions.Clear()
            For Each r In w.Form.StrategyPatterns
                e.Solutions.Add(r.Copy)
            Next
            For Each r In w.Form.StrategySignals
                e.Solutions.Add(r.Copy)
            Next
            For Each r In w.Form.StrategyTechnicals
                e.Solutions.Add(r.Copy)
            Next
            For Each r In w.Form.StrategyPriceLevels
                e.Solutions.Add(r.Copy)
            Next
            response.Data = e.Solutions
        Else
            response.DialogResult = Windows.Forms.DialogResult.Cancel
        End If

        ' The window is disposed on both the OK and Cancel paths, after its collections have been
        ' read.
        w.Dispose()
        w = Nothing

        Return response
    End Function
    ''' <summary>
    ''' Replaces the collection's contents with each input's Copy instead of the original, so edits
    ''' made in the dialog affect the request only when ShowIndicatorSelector copies them back on
    ''' OK. An empty list leaves the collection empty.
    ''' </summary>
    Private Sub LoadInputs(ByVal f As ObjectModel.ObservableCollection(Of InputAndAddinReference), ByVal i As Generic.List(Of InputAndAddinReference))

        f.Clear()
        For Each s In i
            f.Add(s.Copy)
        Next

    End Sub

End Class

End Namespace
