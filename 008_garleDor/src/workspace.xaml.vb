' Switches the main area between start page, layout, analysis and help views. Each view sits in
' its own Grid stacked inside LayoutRoot and is shown by visibility. Start must be called first,
' because it supplies the master application whose events drive SetActiveWorkspaceWindow and whose
' services each view uses. Views are created on first show and kept, except the start page, which
' HideWindows disposes on every switch. The chosen view is stored under LastWorkSpaceWindow, and
' disposal tears down the containers.
Imports garleDor.Core
Imports garleDor.Tools

Partial Public NotInheritable Class WorkSpace : Inherits UserControl : Implements IDisposable

    ''' <summary>
    ''' Help is pinned to 99, while the others take 0 to 4 from their order.
    ''' </summary>
    Public Enum EnumWorkspaceWindow
        NoneSet
        StartPage
        Layout
        Strategy
        Analysis
        Help = 99
    End Enum
    ''' <summary>
    ''' Starting at NoneSet lets the first request for any other view pass the same-view check.
    ''' </summary>
    Private ActiveWorkspaceWindow As EnumWorkspaceWindow =
        EnumWorkspaceWindow.NoneSet

    Private WithEvents Master As MasterApplication

    Friend Sub Start(ByVal m As MasterApplication)
        Master = m
        ' EdgeModeProperty is inherited, so the configured edge mode applies to everything inside
        ' this control.
        Me.SetValue(RenderOptions.EdgeModeProperty,
                    Master.Applications.Config.General.Rendering_EdgeMode)
    End Sub

#Region "    Construction       "
    Dim WindowContainer_Layout As New Grid
    Dim WindowContainer_Home As New Grid
    Dim WindowContainer_Help As New Grid
    Dim WindowContainer_Analysis As New Grid
    Public Sub New()
        InitializeComponent()
        Init()
    End Sub
    Private Sub Master_OnSetActiveWorkspaceWindow(ByVal wsw As EnumWorkspaceWindow) Handles Master.OnSetActiveWorkspaceWindow
        SetActiveWorkspaceWindow(wsw)
    End Sub
    Private Sub Init()
        ' All four containers are added once here; switching never adds or removes them and only
        ' toggles their visibility.
        LayoutRoot.Children.Add(WindowContainer_Layout)
        LayoutRoot.Children.Add(WindowContainer_Help)
        LayoutRoot.Children.Add(WindowContainer_Home)
        LayoutRoot.Children.Add(WindowContainer_Analysis)
    End Sub

#End Region
    Public Sub SetActiveWorkspaceWindow(ByVal e As EnumWorkspaceWindow)
        ' Requesting the current view returns early, so its content is not hidden or rebuilt.
        If e = ActiveWorkspaceWindow Then Exit Sub

        ' All containers are hidden first, so the Strategy case, which shows nothing, leaves the
        ' area blank.
        HideWindows()

        Select Case e
            Case EnumWorkspaceWindow.StartPage
                Master.Applications.UI.ExecuteUIEvent(UIApplication.EnumUIEvent.On_Show_Worskpace_OrOther_Panel)
                WindowContainer_Home.Visibility = Visibility.Visible
                ' HideWindows empties the home container, so a new StartPage is built each time it
                ' is shown.
                If WindowContainer_Home.Children.Count = 0 Then WindowContainer_Home.Children.Add(New StartPage(Master))

            Case EnumWorkspaceWindow.Layout
                Master.Applications.UI.ExecuteUIEvent(UIApplication.EnumUIEvent.On_Show_Worskpace_OrOther_Panel)
                WindowContainer_Layout.Visibility = Visibility.Visible
                If WindowContainer_Layout.Children.Count = 0 Then
                    WindowContainer_Layout.Children.Add(New MarketToolsWorkspace(master))
                    ' Providers that implement ISupportFixedDisclaimerMessage get a banner below
                    ' the tools, with row 0 taking the remaining height and row 1 a fixed 50
                    ' pixels. This runs only when the container is first filled, so the rows are
                    ' added once.
                    If GetType(Provider.ISupportFixedDisclaimerMessage).IsAssignableFrom(Master.PrimaryProvider.GetType) Then
                        WindowContainer_Layout.Children.Add(New BrokerFixedMessage(Master))
                        DirectCast(WindowContainer_Layout, Grid).RowDefinitions.Add(New RowDefinition) : DirectCast(WindowContainer_Layout, Grid).RowDefinitions.Add(New RowDefinition)
                        DirectCast(WindowContainer_Layout, Grid).RowDefinitions(0).Height = New GridLength(1, GridUnitType.Star) : DirectCast(WindowContainer_Layout, Grid).RowDefinitions(1).Height = New GridLength(50)
                        Grid.SetRow(DirectCast(WindowContainer_Layout, Grid).Children(0), 0) : Grid.SetRow(DirectCast(WindowContainer_Layout, Grid).Children(1), 1)
                    End If
                End If

            Case EnumWorkspaceWindow.Help
                Master.Applications.UI.ExecuteUIEvent(UIApplication.EnumUIEvent.On_Show_Help_Panel)
                WindowContainer_Help.Visibility = Visibility.Visible
                If WindowContainer_Help.Children.Count = 0 _
                Then WindowContainer_Help.Children.Add(New HelpWindow(Master))

            Case EnumWorkspaceWindow.Strategy

            Case EnumWorkspaceWindow.Analysis
                Master.Applications.UI.ExecuteUIEvent(UIApplication.EnumUIEvent.On_Show_Worskpace_OrOther_Panel)
                WindowContainer_Analysis.Visibility = Visibility.Visible
                If WindowContainer_Analysis.Children.Count = 0 Then WindowContainer_Analysis.Children.Add(New AnalysisWindow(Master))

        End Select
        ActiveWorkspaceWindow = e

        ' CStr on an enum gives its numeric value, so Help is stored as "99" and Layout as "2".
        Master.Applications.IO("LastWorkSpaceWindow") = CStr(e)
    End Sub

    Private Sub HideWindows()
        WindowContainer_Help.Visibility = Visibility.Hidden
        WindowContainer_Home.Visibility = Visibility.Hidden
        WindowContainer_Analysis.Visibility = Visibility.Hidden
        WindowContainer_Layout.Visibility = Visibility.Hidden

        DestroyGridWorkspaceChild(WindowContainer_Home)
    End Sub

    ''' <summary>
    ''' Each child is passed to ToolSet.Dispose before the container is emptied.
    ''' </summary>
    Private Sub DestroyGridWorkspaceChild(ByVal container As Grid)
        If container.Children.Count > 0 Then
            For Each obj In container.Children
                ToolSet.Dispose(obj)
            Next
            container.Children.Clear()
        End If
    End Sub

    Private Sub DestroyWorkspace()
        ' Applies the same teardown to LayoutRoot, whose children include the four containers
        ' added by Init.
        DestroyGridWorkspaceChild(LayoutRoot)
    End Sub


#Region "    Disposal           "
    'DO NOT CHANGE THESE.. terminal logic added here
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overloads Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                DestroyWorkspace()

            End If
        End If
        Me.disposedValue = True
    End Sub
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "    Theme: pseudohack  "
    Private Sub WorkSpace_Loaded(sender As Object, e As RoutedEventArgs) _
Handles Me.Loaded
        ' Freezing makes the brush read-only. CanFreeze is checked first because Freeze throws on
        ' a brush that cannot be frozen.
        If LayoutRoot.Background.CanFreeze Then LayoutRoot.Background.Freeze()
    End Sub
#End Region


End Class
