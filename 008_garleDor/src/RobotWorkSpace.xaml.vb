Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports garleDor.Abstracts
Imports garleDor.Interfaces

''' <summary>
''' The robot panel's workspace: the robot tree (the root, its groups and their robots) with the
''' commands a user gives them, and for the selected item its activity (status and errors), its
''' settings, its market conditions and, for a robot, its order model.
''' </summary>
Public NotInheritable Class RobotWorkSpace
    Implements ILayout, IDisposable

    Private ReadOnly RobotRoot As RobotGroupRoot = MasterHolder.GetMaster.Applications.Robot.RobotRoot
    Private _Selected As RobotBase
    Private WithEvents Activity As New RobotActivity
    Private WithEvents SettingsForm As New DataForm
    Private WithEvents MarketConditionForm As New ConditionForm_Advanced
    Private WithEvents OrderModelForm As New RobotOrderModelForm

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ExpActivity.Content = Activity
        StackSettings.Children.Add(SettingsForm)
        MarketConditionForm.MinHeight = 400
        ExpMarketConditions.Content = MarketConditionForm
        ExpOrderModel.Content = OrderModelForm

        AddCommand("New", Sub(r) r.Add())
        AddCommand("Remove", AddressOf Remove)
        AddCommand("Online", Sub(r) r.PlaceOnlineByUI())
        AddCommand("Offline", Sub(r) r.TakeOfflineByUI())
        AddCommand("Close Position", Sub(r) r.ClosePositionManually())
        AddCommand("Pause", Sub(r) r.Pause())
        AddCommand("Resume", Sub(r) r.Resume())
        AddCommand("Dock", Sub(r) r.Dock())
        AddCommand("Undock", Sub(r) r.UnDock())
        AddCommand("Reset", Sub(r) r.ResetByUI())
        AddCommand("Reset Metrics", Sub(r) r.ResetPerformanceMetrics())

        If RobotRoot IsNot Nothing Then RobotTree.ItemsSource = New RobotGroupRoot() {RobotRoot}
        ShowItem(Nothing)

    End Sub

    ''' <summary>A button that runs a on the selected item, then shows the item's new state.</summary>
    Private Sub AddCommand(Title As String, a As Action(Of RobotBase))
        Dim b As New Button With {.Content = Title, .Margin = New Thickness(1), .Padding = New Thickness(3, 0, 3, 0)}
        AddHandler b.Click, Sub()
                                If _Selected Is Nothing Then Return
                                a.Invoke(_Selected)
                                If _Selected IsNot Nothing Then _Selected.NotifyObjectStateChanged()
                            End Sub
        CommandPanel.Children.Add(b)
    End Sub

    ''' <summary>Takes a group or robot out of the tree; the root stays.</summary>
    Private Sub Remove(r As RobotBase)
        If r.IsRoot Then Return
        If MessageBox.Show(String.Format("Remove {0}?", r.Title), "Robots", MessageBoxButton.YesNo) <> MessageBoxResult.Yes Then Return
        r.TakeOffline()
        r.Remove()
        ShowItem(Nothing)
    End Sub

    Private Sub RobotTree_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles RobotTree.SelectedItemChanged
        ShowItem(TryCast(e.NewValue, RobotBase))
    End Sub

    ''' <summary>
    ''' Shows r in the panels on the right. The market conditions of the item left are written back
    ''' first; only a robot has an order model.
    ''' </summary>
    Private Sub ShowItem(r As RobotBase)
        SaveMarketConditions()
        If _Selected IsNot Nothing Then _Selected.IsSelected = False
        _Selected = r

        ScrollViewer1.Visibility = UIHelper.ToVisibilityCollasped(r IsNot Nothing)
        InstructionLabel.Visibility = UIHelper.ToVisibilityCollasped(r Is Nothing)
        If r Is Nothing Then Return

        r.IsSelected = True
        If RobotRoot IsNot Nothing Then RobotRoot.SelectedItem = r.ItemGUID

        TitleBox.SetBinding(TextBox.TextProperty, New Binding("Title") With {.Source = r, .Mode = BindingMode.TwoWay})
        OverridesGlobalBox.SetBinding(CheckBox.IsCheckedProperty, New Binding("OverridesGlobalConfiguration") With {.Source = r, .Mode = BindingMode.TwoWay})
        OverridesLocalBox.SetBinding(CheckBox.IsCheckedProperty, New Binding("OverridesLocalConfiguration") With {.Source = r, .Mode = BindingMode.TwoWay})
        OverridesGlobalBox.Visibility = UIHelper.ToVisibilityCollasped(r.IsGroup)
        OverridesLocalBox.Visibility = OverridesGlobalBox.Visibility

        Activity.SetDataContext(r)
        LoadSettingsSelector()
        MarketConditionForm.SupportsConditionFromOrderQuote = r.SupportsConditionFromOrderQuote
        MarketConditionForm.LoadConditionAsRoot(r.MarketConditions)

        ExpOrderModel.Visibility = UIHelper.ToVisibilityCollasped(r.IsRobot)
        If r.IsRobot Then OrderModelForm.SetDataContext(r)
    End Sub

    ''' <summary>
    ''' The settings the selected item uses: a robot its own; a group its group settings, the global
    ''' ones that apply to it and the robot settings it gives its robots when it overrides them; the
    ''' root the global settings and the settings a new robot starts with.
    ''' </summary>
    Private Sub LoadSettingsSelector()
        Dim l As New List(Of KeyValuePair(Of String, Object))
        If _Selected.IsRobot Then
            l.Add(New KeyValuePair(Of String, Object)("Robot", _Selected.SettingsLocal))
        ElseIf _Selected.IsGroup Then
            l.Add(New KeyValuePair(Of String, Object)("Group", _Selected.SettingsGroup))
            l.Add(New KeyValuePair(Of String, Object)("Global", _Selected.SettingsGlobal))
            l.Add(New KeyValuePair(Of String, Object)("Robots of the group", _Selected.SettingsLocal))
        Else
            l.Add(New KeyValuePair(Of String, Object)("Global", _Selected.SettingsGlobal))
            l.Add(New KeyValuePair(Of String, Object)("New robots", CType(_Selected, RobotGroupRoot).DefaultRobotConfiguration))
        End If
        SettingsSelector.ItemsSource = l
        SettingsSelector.SelectedIndex = 0
    End Sub

    Private Sub SettingsSelector_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SettingsSelector.SelectionChanged
        If SettingsSelector.SelectedItem Is Nothing Then Return
        SettingsForm.DataFormItem = CType(SettingsSelector.SelectedItem, KeyValuePair(Of String, Object)).Value
    End Sub

    ''' <summary>Which global settings a group uses changes with its override flag.</summary>
    Private Sub OverridesGlobalBox_Click(sender As Object, e As RoutedEventArgs) Handles OverridesGlobalBox.Click
        If _Selected IsNot Nothing Then LoadSettingsSelector()
    End Sub

    ''' <summary>A robot's settings feed its order (permission); the order model form takes them up.</summary>
    Private Sub SettingsForm_DataChanged(sender As Object) Handles SettingsForm.DataChanged
        If _Selected Is Nothing Then Return
        If _Selected.IsRobot Then
            OrderModelForm.NotifyDataformChanged()
        Else
            _Selected.NotifyObjectStateChanged()
        End If
    End Sub

    Private Sub SaveMarketConditions() Handles MarketConditionForm.OnSave, MarketConditionForm.OnConditionChanged
        If _Selected IsNot Nothing Then _Selected.MarketConditions.CopyFrom(MarketConditionForm.RootCondition)
    End Sub

    ''' <summary>The item found by its GUID: the root, one of its groups or one of their robots.</summary>
    Private Function FindByGUID(GUID As String) As RobotBase
        If RobotRoot Is Nothing OrElse GUID = Nothing Then Return Nothing
        If RobotRoot.ItemGUID = GUID Then Return RobotRoot
        Dim g As RobotBase = RobotRoot.Items.FirstOrDefault(Function(i) i IsNot Nothing AndAlso i.ItemGUID = GUID)
        If g IsNot Nothing Then Return g
        Return RobotRoot.FindByGUID(GUID)
    End Function

#Region "ILayout"

    ''' <summary>Restores the order model form and shows the item that was selected.</summary>
    Public Sub LoadLayout(e As XElement) Implements ILayout.LoadLayout
        Dim xe = SuperSubBaseAbstract.GetLoadByKey(e, "RobotWorkSpace")
        If xe Is Nothing Then Return
        OrderModelForm.LoadLayout(SuperSubBaseAbstract.GetLoadByKey(xe, "OrderModel"))
        ShowItem(FindByGUID(SuperSubBaseAbstract.LoadAttributeShared(xe, "SelectedItem", Nothing)))
    End Sub

    Public Sub SaveLayout(e As XElement) Implements ILayout.SaveLayout
        SaveMarketConditions()
        Dim xe = SuperSubBaseAbstract.CreateNewXElement(Me)
        If _Selected IsNot Nothing Then SuperSubBaseAbstract.SaveAttributeShared(xe, "SelectedItem", _Selected.ItemGUID)
        SuperSubBaseAbstract.SaveToByKey(xe, "OrderModel", OrderModelForm.SaveLayout())
        SuperSubBaseAbstract.SaveToByKey(e, "RobotWorkSpace", xe)
    End Sub

#End Region

#Region "IDisposable"

    Private disposedValue As Boolean

    Public Sub Dispose() Implements IDisposable.Dispose
        If disposedValue Then Return
        SaveMarketConditions()
        If _Selected IsNot Nothing Then _Selected.IsSelected = False
        _Selected = Nothing
        Activity.Dispose()
        MarketConditionForm.Dispose()
        OrderModelForm.Dispose()
        RobotTree.ItemsSource = Nothing
        disposedValue = True
    End Sub

#End Region

End Class
