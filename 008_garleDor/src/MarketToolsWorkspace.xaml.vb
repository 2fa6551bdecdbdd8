#Region "Imports"

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel
Imports System.Xml.Linq
Imports System.IO.Compression
Imports garleDor.Core
Imports garleDor.Abstracts
Imports garleDor.Interfaces
Imports garleDor.Addin
Imports garleDor.Tools
Imports garleDor.Linx.Server
Imports GS.Extension
Imports GS.CustomToolTip

#End Region

Public NotInheritable Partial Class MarketToolsWorkspace
    Implements IDisposable

#Region "Declarations"

    'Flags
    Private _disposed As Boolean = False
    Private _started As Boolean = False

    'Objects

    Private WithEvents _UI As UIApplication
    Private WithEvents _IO As IOApplication
    Private WithEvents _master As MasterApplication

    Private ReadOnly Property Master As MasterApplication
        Get
            Return _master
        End Get
    End Property

#End Region

#Region "Module Loaded"

    ''' <summary>
    ''' Setting the WithEvents fields here attaches the UI and IO event handlers, so tools and
    ''' layouts can be requested as soon as the control exists.
    ''' </summary>
    Public Sub New(ByVal m As MasterApplication)


        InitializeComponent()

        _master = m
        _UI = m.Applications.UI
        _IO = m.Applications.IO

    End Sub

    Private Sub AddViewToGrid(ByVal Layout As Grid, ByVal win As UIElement, ByVal ColumnNum As Int32)

        If win Is Nothing Then
            Layout.ColumnDefinitions.Item(ColumnNum).Width = New GridLength(ColumnNum)
        Else
            Layout.Children.Add(win)
            Grid.SetColumn(win, ColumnNum)
        End If

    End Sub

    Friend Sub InitComponents()

    End Sub

    Friend Sub Start()
        InitComponents()

#Region "Directories"

        OpenDefaultLayout()

#End Region

    End Sub


#End Region

#Region "UI Events"

    Private Sub AddNewView()
        'Must create function to pick different default type of views here
        'Current view will consist of an empty view with defaults
        AddNewView(True)
    End Sub

    ''' <summary>
    ''' A new view can be removed, is not fixed, and is saved with the layout. It starts with an
    ''' empty layout and always replaces the current view.
    ''' </summary>
    Private Sub AddNewView(ByVal SelectTab As Boolean)
        Dim NewView As New LayoutView
        With NewView
            .Text = "New View"
            .CanRemove = True
            .IsFixed = False
            .SaveAsPartOfLayout = True
            .AddEmptyLayout()
        End With
        AddView(NewView, True)
    End Sub

#Region "View handlers"

    Friend Sub AddView(ByVal l As LayoutView)

        AddView(l, False)
    End Sub

    ''' <summary>
    ''' Only one view is shown at a time. The previous content is disposed before the new view takes
    ''' its place.
    ''' </summary>
    Friend Sub AddView(ByVal l As LayoutView, ByVal SelectTab As Boolean)
        Try
            ClearLayout()
            Me.Content = l
        Catch
        End Try

        Try

        Catch ex As Exception
        End Try
    End Sub

#End Region

    Private Sub UI_OnAddCustomTool_EVENT(ByVal toolContent As String) Handles _UI.OnAddCustomTool
        Try
            ' When no view is shown, an empty one is created first so the cast to LayoutView below
            ' has a target.
            If Content Is Nothing Then AddNewView(True)
            Dim add As Boolean = True
            add = True
            If add Then
                Dim wnd As New gsWindow()
                Dim myobj = Master.Applications.Strategy.LoadAddInPlatformWindow(toolContent)
                If myobj Is Nothing Then
                    MessagePlusBox.Show("This tool doesn't exist yet.")
                    Exit Sub
                End If
                wnd.Add(myobj)
                Dim w As WindowsSetup
                w = CType(myobj, IWindowsSetup).WindowSetup
                If TypeOf (myobj) Is AddInPlatformWindow Then
                    ' Only AddInPlatformWindow instances get an add-in connection. Other add-in
                    ' objects are hosted without one.
                    Master.Applications.Strategy.AttachAddinConnection(CType(myobj, AddInPlatformWindow))
                End If
                With wnd
                    .Width = Convert.ToDouble(w.Width)
                    .Height = Convert.ToDouble(w.Height)
                    .CanResize = w.CanResize
                    .IsMaximized = w.IsMaximized
                    ' VB treats Nothing and an empty string as equal here, so a blank setup title
                    ' also falls back to the add-in title.
                    .TitleContent = If(w.Title = Nothing, CType(myobj, IAddinClassInfo).AddinInfo.Title, w.Title)
                    .MinHeight = Convert.ToDouble(w.MinHeight)
                    .MinWidth = Convert.ToDouble(w.MinWidth)
                    .RemainInsideParent = False
                End With
                wnd.DialogMode = WindowStyle.ToolWindow
                CType(Me.Content, LayoutView).Add(wnd)
                ' The window is positioned and raised only after it has been added to the view.
                wnd.SetRandomPosition()
                wnd.SetTopMost()
                wnd = Nothing
            Else
                MessagePlusBox.Show("Please select view to add tool.")
            End If
        Catch ex As Exception
            ' A failure to write the debug dump is ignored so the user still sees the alert below.
            Try
                DebugMessage.DumpDebugInformationDirect(ex, "UI_OnAddCustomTool_EVENT")
            Catch
            End Try

            AlertCannotAddTool()
        End Try
    End Sub

    Private Sub UI_OnAddToolWithOptions(ByVal toolobj As garleDor.Core.UIApplication.EnumTools, ByVal Options As Dictionary(Of String, Object)) Handles _UI.OnAddToolWithOptions

        Try
            If Content Is Nothing Then AddNewView(True)
            Dim add As Boolean = True
            add = True
            If add Then
                Dim wnd As New gsWindow()
                Dim toolcode As String = toolobj.ToString()
                Dim myobj As Object = Nothing
                Dim w As WindowsSetup
                Select Case toolobj
                    ' Orders_View has no class of its own. It is the Account_View tool opened in
                    ' order mode.
                    Case UIApplication.EnumTools.Orders_View
                        toolcode = UIApplication.EnumTools.Account_View.ToString()
                End Select
                Select Case toolobj
                    Case UIApplication.EnumTools.Orders_View
                        myobj = New gsTT_Account_View(gsTT_Account_View.EnumDisplayMode.OrderView)
                    Case Else
                        ' The other tools are found by name. For example, Account_View resolves to
                        ' "garleDor.gsTT_Account_View".
                        myobj = SuperSubBaseAbstract.CreateObjectInstance("garleDor.gsTT_" + toolcode)
                End Select
                If myobj Is Nothing Then
                    MessagePlusBox.Show("This tool doesn't exist yet.")
                    Exit Sub
                End If
                ' The modify-order request (UIApplication.ShowOrderEntry) hands its order on.
                If Options IsNot Nothing AndAlso Options.ContainsKey("Order") AndAlso TypeOf myobj Is Interfaces.IModifyOrder Then CType(myobj, Interfaces.IModifyOrder).ModifyOrder(Options("Order"))
                wnd.Add(myobj)
                w = CType(myobj, IWindowsSetup).WindowSetup
                With wnd
                    .Width = Convert.ToDouble(w.Width)
                    .Height = Convert.ToDouble(w.Height)
                    .CanResize = w.CanResize
                    .IsMaximized = w.IsMaximized
                    ' When there is no setup title, the enum name is used with underscores as
                    ' spaces, so "Orders_View" becomes "Orders View".
                    .TitleContent = If(w.Title = Nothing, toolobj.ToString.Replace("_", " "), w.Title)
                    .MinHeight = Convert.ToDouble(w.MinHeight)
                    .MinWidth = Convert.ToDouble(w.MinWidth)
                    .RemainInsideParent = False
                End With
                wnd.DialogMode = WindowStyle.ToolWindow
                CType(Me.Content, LayoutView).Add(wnd)
                wnd.SetRandomPosition()
                wnd.SetTopMost()
                wnd = Nothing

            Else
                MessagePlusBox.Show("Please select view to add tool.")
            End If
        Catch ex As Exception
            Try
                DebugMessage.DumpDebugInformationDirect(ex, "UI_OnAddToolWithOptions")
            Catch
            End Try

            AlertCannotAddTool()
        End Try

    End Sub

    Private Sub UI_OnToolPanelToggle_EVENT(ByVal toolobj As UIApplication.EnumTools) Handles _UI.OnAddTool
        ' A plain add request is the same as an add with no options.
        UI_OnAddToolWithOptions(toolobj, Nothing)
    End Sub

    Private Sub UI_OnTogglePanelEvent(panel As UIApplication.EnumUIPanels) Handles _UI.OnTogglePanel
        Select Case panel

        End Select
        GetMainUI().ShowDialog(panel)
    End Sub

#Region "IO Handlers"

    ''' <summary>
    ''' Resets, prepares whatever is needed to save this window and its components IN XAML 
    ''' or completely create a new blank layout ready to add other tools. This will also most
    ''' likely not create a newtab automatically as that is not the purpose of this procedure
    ''' </summary>

    Friend Sub ClearLayout()
        ' Failures while disposing are ignored so a layout change can still go ahead. A Nothing
        ' Content is what later makes the tool handlers create a fresh view.
        Try
            If Not Content Is Nothing Then
                ToolSet.Dispose(Content)
                Content = Nothing
            End If
        Catch
        End Try
    End Sub

#End Region

    'Contains instructions on how to initialize this form when a new dataset is loaded and replaces
    'whatever layout we were working on previously (if any).
    'Additionally, it does not create a new tab to hold the layout, it is assumed that one already exists
    Private Sub IO_OnClearLayout_Event() Handles _IO.OnClearLayout
        ClearLayout()
    End Sub

    Private Sub IO_OnLoadLayoutEvent(ByVal LayoutRoot As XDocument) Handles _IO.OnLoadLayout
        'This is part of the notion that "Everything is Windows", a layout should be viewed
        'as a big window, all it contains are different windows that are, themselves, WorkspaceWindows

        ClearLayout()
        ' Per-layout data is cleaned up before the new layout is read, including when the layout
        ' turns out to be empty.
        Master.DataManager.CleanUpUsedDataPerLayoutChange()

        If LayoutRoot Is Nothing Then
            AddNewView(True)
            Exit Sub
        End If

        ' The expected shape is document root, then a first child, then one element per view.
        If LayoutRoot.Elements.First IsNot Nothing Then
            If LayoutRoot.Elements.First.Elements.Count > 0 Then
                Dim defaultRoot As XElement = LayoutRoot.Elements.First.Elements.First

                If defaultRoot.Elements.Count = 0 Then
                    AddNewView(True)
                    Exit Sub
                End If

                For Each v As XElement In defaultRoot.Elements
                    ' Views are added after this handler returns. Each AddView clears the one
                    ' before it, so the last element is the view left showing.
                    Dispatcher.BeginInvoke(Sub() AddView(New LayoutView(v)))
                Next
            End If
        End If
    End Sub

    Private Sub IO_OnSaveLayoutEvent(ByVal LayoutRoot As XElement) Handles _IO.OnSaveLayout
        ' The workspace element is appended even when no view is saved into it.
        Dim LayoutRootWs As XElement = SuperSubBaseAbstract.CreateNewXElement(Me)
        If TypeOf Content Is LayoutView Then
            With CType(Content, LayoutView)
                If .SaveAsPartOfLayout Then .SaveLayout(LayoutRootWs)
            End With
        End If

        LayoutRoot.Add(LayoutRootWs)

        'Specific call to a manager or a tool
        SaveAllData()
    End Sub

#End Region

    Private Sub UI_OnLogOut_EVENT(ByVal reason As UIApplication.EnumLogOutReason) Handles _UI.OnLogOut
        SaveAllData()
    End Sub

    Private Sub SaveAllData()

        'Specific call to a manager or a tool
        Master.Applications.Order.SaveAllData()
    End Sub

    Protected Sub Dispose(ByVal disposing As Boolean)

        If Not _disposed Then
            If disposing Then
                ' The dirty flag is cleared before the layout is disposed. Setting the WithEvents
                ' fields to Nothing detaches their handlers.
                _master.LayoutIsDirty = False
                ClearLayout()
                _UI = Nothing
                _IO = Nothing
                _master = Nothing
            End If
        End If
        _disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Call the overridden Dispose(Boolean) method. Pass True for disposing to indicate
        ' we are not being called via a finalizer call.
        Dispose(True)
        ' Added to signal the Garbage Collector that this instance has already been disposed of
        ' so the finalizer does not need to run.
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub InitializeData()

        Try
        Catch
        End Try

        SaveAllData()
    End Sub


    Private Sub OpenDefaultLayout()
        ' Opening the layout raises the IO load event, which this control handles. The layout is
        ' marked dirty once that has happened.
        Master.Applications.IO.OpenDefaultOrLastOpenedLayout()

        Master.LayoutIsDirty = True
    End Sub

    Private Sub MarketToolsWorkspace_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' WPF can raise Loaded more than once, for example when the control is re-parented, but
        ' the default or last layout is opened only the first time.
        If _started Then Exit Sub
        _started = True
        Start()
    End Sub

    Private Sub AlertCannotAddTool()
        MessagePlusBox.Show("Cannot add tool at this time. Please try again. This issue has been logged in the debug folder." + Environment.NewLine +
        "Make sure you have the proper administrative permissions while using garleDor and" + Environment.NewLine +
        "that you have the proper computing capacity. Restart your session and try again." + Environment.NewLine +
        "Please contact garleDor support if problem persist.")
    End Sub

End Class
