' Edits an option configuration as a tree. The TreeView holds one top-level
' OptionBuilderNodeRender that wraps the root OptionConfiguration, and a DataForm shows whichever
' node's condition is selected. Toolbar buttons and a right-click menu add, remove, cut, copy and
' paste nodes; most edits then re-render the tree through FormatCuase and raise OnSave,
' OnAddCondition/OnRemoveCondition and AfterAnyFormDataChange for the host. Selection handling is
' queued on the dispatcher, and _Syncinit makes it bail out while a root is being rebuilt. Through
' ILayout, the tree row height and the root configuration are persisted as XML; export and import
' go through Master.Applications.IO.
Imports garleDor.Abstracts
Imports garleDor.Core
Imports garleDor.Interfaces
Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml.Linq


Public NotInheritable Class Options_Builder_Form
    Implements ILayout, IDisposable

    ''' <summary>
    ''' Used only to queue SelectedItemChanged through Dispatcher.BeginInvoke.
    ''' </summary>
    Public Delegate Sub InvokeDelegate()

    Public Event OnRemoveCondition()
    Public Event OnAddCondition()
    Public Event AfterAnyFormDataChange()

    ''' <summary>
    ''' Node the context menu was opened for, set in ItemRightClick; MenuItem_Click does nothing
    ''' while it is Nothing, and both menu actions and RemoveCondition reset it.
    ''' </summary>
    Dim _TreeviewContex_NodeObj As OptionBuilderNodeRender = Nothing

    Public Sub New()
        InitializeComponent()
        ' The DataForm comes from a field initializer, which runs before this body, so it already
        ' exists here; it stays hidden until a node is selected.
        ConditionPropertyForm1.Visibility = Visibility.Collapsed
        PanelPropertiesRoot.Children.Add(ConditionPropertyForm1)
    End Sub

    ''' <summary>
    ''' Cut and Delete call RemoveCondition, which already raises OnRemoveCondition and
    ''' AfterAnyFormDataChange. They leave DidChange False, so the events below do not fire
    ''' again. Copy leaves DidChange False and raises no events.
    ''' </summary>
    Private Sub MenuItem_Click(sender As Object, e As Windows.RoutedEventArgs)
        If _TreeviewContex_NodeObj Is Nothing Then Return
        Dim DidChange = False
        ' The clicked item is matched by comparing its Name with each menu item's Name; an
        ' unmatched name changes nothing but still re-renders below.
        Select Case (CType(sender, MenuItem).Name)
            Case mnCut.Name
                _TreeviewContex_NodeObj.CopyToClipBoard()
                RemoveCondition(_TreeviewContex_NodeObj)

            Case mnNew.Name
                _TreeviewContex_NodeObj.Add()
                DidChange = True

            Case mnDelete.Name
                _TreeviewContex_NodeObj.Condition.MarkForRemoval()
                RemoveCondition(_TreeviewContex_NodeObj)

            Case mnCopy.Name
                _TreeviewContex_NodeObj.CopyToClipBoard()
            Case mnPaste.Name
                _TreeviewContex_NodeObj.PasteFromClipBoard()
                DidChange = True
            Case Else
        End Select

        ' The node is cleared and the menu closed before any event fires, so handlers never see a
        ' stale context node.
        _TreeviewContex_NodeObj = Nothing
        ContextMenu1.IsOpen = False
        If DidChange Then RaiseEvent OnAddCondition()
        If DidChange Then RaiseEvent AfterAnyFormDataChange()
        FormatCuase()

    End Sub

    Private Sub ShowContextMenu(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        ' Passing Nothing gives the position relative to the window root; it is then applied as
        ' the menu's Canvas.Left/Top attached values.
        Dim PointThing As Point = e.GetPosition(Nothing)
        If ContextMenu1.Visibility <> Visibility.Visible Then
            ContextMenu1.Visibility = Visibility.Visible
        End If
        ContextMenu1.SetValue(Canvas.LeftProperty, PointThing.X)
        ContextMenu1.SetValue(Canvas.TopProperty, PointThing.Y)
        PointThing = Nothing

        ContextMenu1.IsOpen = True
    End Sub


    Private Sub ItemRightClick(sender As Object, e As Input.MouseButtonEventArgs)
        ContextMenu1.IsOpen = False
        If sender Is Nothing Then Return
        _TreeviewContex_NodeObj = CType(sender, OptionBuilderNodeRender)
        ' Each menu item's visibility follows the matching Can... check on the clicked node, so
        ' only actions valid for that node are offered.
        mnNew.Visibility = UIHelper.ToVisibilityCollasped(_TreeviewContex_NodeObj.CanAdd)
        mnCopy.Visibility = UIHelper.ToVisibilityCollasped(_TreeviewContex_NodeObj.CanCopyToClipBoard)
        mnCut.Visibility = UIHelper.ToVisibilityCollasped(_TreeviewContex_NodeObj.CanCutToClipBoard())
        mnPaste.Visibility = UIHelper.ToVisibilityCollasped(_TreeviewContex_NodeObj.CanPasteFromClipBoard)
        mnDelete.Visibility = UIHelper.ToVisibilityCollasped(_TreeviewContex_NodeObj.CanDelete)
        ' The condition reduces to "Copy or Cut or Delete is visible"; e.g. a node allowing only
        ' Delete shows Separator1, while one allowing only New hides it.
        Separator1.Visibility = UIHelper.ToVisibilityCollasped(Not ((mnCopy.Visibility <> Visibility.Visible) AndAlso (mnCut.Visibility <> Visibility.Visible)) OrElse mnDelete.Visibility = Visibility.Visible)
        ' Separator2 is shown exactly when Paste is.
        Separator2.Visibility = UIHelper.ToVisibilityCollasped(mnPaste.Visibility = Visibility.Visible)

        ShowContextMenu(sender, e)
    End Sub

    ''' <summary>
    ''' Used by the save and load buttons for export, import and saved-configuration notification.
    ''' </summary>
    Friend ReadOnly Property Master() As MasterApplication
        Get
            Return A.MasterHolder.GetMaster
        End Get
    End Property


    Private WithEvents ConditionPropertyForm1 As New DataForm

    ''' <summary>
    ''' True once the root holds at least one child condition.
    ''' </summary>
    Friend Function HasRootConditions() As Boolean
        Return _RootCondition.Items.Count > 0
    End Function

    Friend ReadOnly Property RootCondition() As OptionConfigurationBase
        Get
            Return _RootCondition
        End Get
    End Property

    ''' <summary>
    ''' AddCondition replaces this instance when the tree is empty, so RootCondition can return
    ''' different objects over time.
    ''' </summary>
    Dim _RootCondition As New OptionConfiguration

    ''' <summary>
    ''' Called after each load so the root keeps the enum_OptionConfiguration group type even when
    ''' CopyFrom brought another.
    ''' </summary>
    Public Sub FormatConditionRoot()
        _RootCondition.ConditionGroup = OptionConfigurationBase.EnumOptionConfigurationType.enum_OptionConfiguration
    End Sub

    Friend Sub LoadConditionAsRoot(c As OptionConfiguration)
        ' While True, SelectedItemChanged exits at once if it runs during the rebuild.
        _Syncinit = True
        Treeview1.Items.Clear()
        _RootCondition.Items.Clear()
        If c Is Nothing Then
            _RootCondition.Title = "Root"
        Else
            _RootCondition.CopyFrom(c)
            ' A source without a title still gets "Root" as the root title.
            If c.Title = Nothing Then
                _RootCondition.Title = "Root"
            End If
        End If

        FormatConditionRoot()
        Treeview1.Items.Clear()
        ' The tree always ends with exactly one top node, created with a Nothing parent.
        Treeview1.Items.Add(New OptionBuilderNodeRender(_RootCondition, Nothing))
        _Syncinit = False
    End Sub


    Friend Sub LoadSystemConditions(c As ObjectModel.ObservableCollection(Of OptionConfigurationBase))
        Treeview1.Items.Clear()
        _RootCondition.Items.Clear()
        FormatConditionRoot()
        For Each domethingwith As OptionConfigurationBase In c
            ' Each item is rebuilt as a new OptionConfigurationBase from its Save output instead
            ' of adding the caller's instances; unlike LoadConditionAsRoot, neither _Syncinit nor
            ' the title is touched.
            _RootCondition.Items.Add(New OptionConfigurationBase(domethingwith.Save))
        Next
        Treeview1.Items.Clear()
        Treeview1.Items.Add(New OptionBuilderNodeRender(_RootCondition, Nothing))
    End Sub

    Friend Sub LoadConditionsFromMaster()

    End Sub

    Friend Sub AddCondition()
        ' Cleared when the tree is empty, so the first call only creates and selects a root; e.g.
        ' on an empty tree the first Add click makes the root and the second adds a child under
        ' it.
        Dim doAddFirst As Boolean = True
        If Treeview1.SelectedItem Is Nothing Then
            If Treeview1.Items.Count = 0 Then
                doAddFirst = False
                Treeview1.Items.Clear()
                _RootCondition = New OptionConfiguration
                Treeview1.Items.Add(New OptionBuilderNodeRender(_RootCondition, Nothing))
                ' Node renders are TreeViewItems, so selecting one here also fires
                ' SelectedItemChanged.
                CType(Treeview1.Items.Item(0), TreeViewItem).IsSelected = True
            End If
            ' A lone top node with nothing selected becomes the target, so Add works without
            ' selecting the root first.
            If Treeview1.Items.Count = 1 And Treeview1.SelectedItem Is Nothing Then
                CType(Treeview1.Items.Item(0), TreeViewItem).IsSelected = True
            End If
        End If
        ' Still no selection (e.g. several top-level items), so the user is asked to pick a parent
        ' instead.
        If Treeview1.SelectedItem Is Nothing Then
            AddToRoot()
            Return
        End If
        If doAddFirst Then CType(Treeview1.SelectedItem, OptionBuilderNodeRender).Add()
        Save()
        RaiseEvent OnAddCondition()
        RaiseEvent AfterAnyFormDataChange()
    End Sub
    Private Sub AddToRoot()
        MessagePlusBox.Show("Please select item to add child.")
    End Sub
    Friend Sub RemoveCondition(r As OptionBuilderNodeRender)
        If r Is Nothing Then Exit Sub
        ' A child node is marked and its parent drops all marked children; a node whose parent is
        ' not a node render (the root inside the TreeView) clears the whole tree instead. With no
        ' parent at all nothing is removed, yet the events below still fire.
        If r.Parent IsNot Nothing Then
            If TypeOf (r.Parent) Is OptionBuilderNodeRender Then
                Dim _P As OptionBuilderNodeRender = CType(r.Parent, OptionBuilderNodeRender)
                r.Condition.MarkForRemoval()
                _P.RemoveAllMarkedForRemoval()
            Else
                r = Nothing
                Treeview1.Items.Clear()
            End If
        End If

        r = Nothing
        _TreeviewContex_NodeObj = Nothing
        Save()
        RaiseEvent OnRemoveCondition()
        RaiseEvent AfterAnyFormDataChange()
    End Sub

    ''' <summary>
    ''' Acts on the selected node; with no selection it only shows the select-an-item message.
    ''' </summary>
    Friend Sub RemoveCondition()
        _TreeviewContex_NodeObj = Nothing
        If Treeview1.SelectedItem Is Nothing Then
            AddToRoot()
            Return
        End If
        RemoveCondition(CType(Treeview1.SelectedItem, OptionBuilderNodeRender))
    End Sub

    ''' <summary>
    ''' WithEvents field: reassigning it in SelectedItemChanged moves the PropertyChanged
    ''' subscription to the newly selected condition.
    ''' </summary>
    Private WithEvents _SelectedOptionConfigurationBase As OptionConfigurationBase

    Private Sub Treeview1_MouseRightButtonDown(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs) Handles Treeview1.MouseRightButtonDown
        e.Handled = True
        ContextMenu1.IsOpen = False
        Try
            ' The hit element is walked up its Parent chain (late-bound) until the first node
            ' render, so clicking inside a nested node opens its own menu. Any failure, such as an
            ' element without a Parent, is swallowed by the Catch and no menu opens.
            Dim hitElement As Object = Treeview1.InputHitTest(e.GetPosition(Treeview1))
            If hitElement Is Nothing Then Exit Sub
            While hitElement.Parent IsNot Nothing
                hitElement = hitElement.Parent
                If TypeOf (hitElement) Is OptionBuilderNodeRender Then
                    Exit While
                End If
            End While
            If Not TypeOf (hitElement) Is OptionBuilderNodeRender Then Exit Sub
            If hitElement Is Nothing Then Exit Sub
            ItemRightClick(hitElement, e)

        Catch ex As Exception


        End Try
    End Sub

    Dim _Syncinit As Boolean = False

    Private Sub TreeView1_SelectedItemChanged(sender As Object, e As Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles Treeview1.SelectedItemChanged
        ' Background priority lets the TreeView finish its selection work before buttons and the
        ' DataForm are updated.
        Dispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.Background, New InvokeDelegate(AddressOf SelectedItemChanged))

    End Sub

    Private Sub SelectedItemChanged()
        If _Syncinit Then Exit Sub
        Try

            ' No selection shows the root info panel and hides the DataForm; Remove is disabled
            ' because it needs a selected node.
            If Treeview1.SelectedItem Is Nothing Then
                PanelConditionRootInfo.Visibility = Visibility.Visible
                ConditionPropertyForm1.Visibility = Visibility.Collapsed
                btnRemoveCondition.IsEnabled = False
                btnAddCondition.IsEnabled = True
                btnSaveCondition.IsEnabled = Treeview1.Items.Count > 0
                btnLoadCondition.IsEnabled = True
            Else
                Dim AddToRootLevel As Boolean = CType(Treeview1.SelectedItem, TreeViewItem).Parent Is Treeview1
                _SelectedOptionConfigurationBase = CType(Treeview1.SelectedItem, OptionBuilderNodeRender).Condition
                btnRemoveCondition.IsEnabled = Treeview1.SelectedItem IsNot Nothing
                btnAddCondition.IsEnabled = True
                btnSaveCondition.IsEnabled = True
                btnLoadCondition.IsEnabled = True
                PanelConditionRootInfo.Visibility = Visibility.Collapsed
                ConditionPropertyForm1.Visibility = Visibility.Visible
                ' The DataForm now edits the selected node's condition directly; its DataChanged
                ' is forwarded by OnDataFormChanged.
                ConditionPropertyForm1.DataFormItem = CType(Treeview1.SelectedItem, OptionBuilderNodeRender).Condition
            End If
        Catch ex As Exception
            ' Any failure falls back to the info panel with the DataForm hidden.
            PanelConditionRootInfo.Visibility = Visibility.Visible
            ConditionPropertyForm1.Visibility = Visibility.Collapsed
        End Try
        ' Runs on every path and wins over the branch settings: saving is possible whenever the
        ' tree has a node.
        btnSaveCondition.IsEnabled = Treeview1.Items.Count > 0
    End Sub

    Private Sub btnAddCondition_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnAddCondition.Click
        AddCondition()
        FormatCuase()
    End Sub

    Private Sub btnRemoveCondition_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnRemoveCondition.Click
        RemoveCondition()
        FormatCuase()
    End Sub

    Private Sub grsplSplitter_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles grsplSplitter.MouseEnter
        ' The splitter stays nearly invisible and only shows up while the pointer is over it.
        grsplSplitter.Opacity = 0.8
    End Sub

    Private Sub grsplSplitter_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles grsplSplitter.MouseLeave
        grsplSplitter.Opacity = 0.01
    End Sub

    ''' <summary>
    ''' Save only raises this event; writing the data is left to its handlers.
    ''' </summary>
    Friend Event OnSave()

    Friend Sub Save()
        RaiseEvent OnSave()
    End Sub

    Public Event OnConditionChanged(c As OptionConfigurationBase)

    ''' <summary>
    ''' Fires for property changes on whichever condition was last selected in the tree.
    ''' </summary>
    Private Sub _SelectedOptionConfigurationBase_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Handles _SelectedOptionConfigurationBase.PropertyChanged
        FireConditionChanged(_SelectedOptionConfigurationBase)
    End Sub

    Private Sub FireConditionChanged(c As OptionConfigurationBase)
        RaiseEvent OnConditionChanged(c)
        RaiseEvent AfterAnyFormDataChange()
    End Sub

    Private _isDisposed As Boolean

    ''' <summary>
    ''' Dispose the object.
    ''' </summary>
    ''' <param name="disposing">Indicates whether the object is disposing.</param>
    Protected Sub Dispose(disposing As Boolean)
        ' Repeat calls are ignored; LayoutRoot is cleared whether or not disposing is True.
        If Not _isDisposed Then
            If disposing Then
                ConditionPropertyForm1.Dispose()
                ContextMenu1.IsOpen = False
            End If
            LayoutRoot.Children.Clear()
        End If
        _isDisposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Sub LoadLayout(ByVal e As XElement) Implements ILayout.LoadLayout
        ' Looks up the child element named for this form; the "h" attribute sets the tree row
        ' height, defaulting to 1500.
        Dim xmlLayout = e.Element(SuperSubBaseAbstract.GetXElementName(Me))
        If xmlLayout IsNot Nothing Then RowTree.Height = New GridLength(CDbl(SuperSubBaseAbstract.LoadAttributeShared(xmlLayout, "h", CStr(1500))))
        Dim xmlCondition = SuperSubBaseAbstract.GetLoadByKey(xmlLayout, "OptionConfiguration")
        If xmlCondition Is Nothing Then Exit Sub
        ' IgnoreMessages is True, so a bad stored configuration fails silently instead of showing
        ' a dialog.
        LoadCondition(New OptionConfiguration(xmlCondition), True)
    End Sub

    Public Sub SaveLayout(ByVal e As XElement) Implements ILayout.SaveLayout
        Dim xmlLayout = SuperSubBaseAbstract.CreateNewXElement(Me)
        SuperSubBaseAbstract.SaveAttributeShared(xmlLayout, "h", CStr(RowTree.ActualHeight))
        If Treeview1.Items.Count > 0 Then
            ' Works on the result of Copy rather than the live root condition, so TransfuseLegs is
            ' applied to what gets saved, not to the tree being edited.
            Dim Config As OptionConfiguration = DirectCast(CType(Treeview1.Items.Item(0), OptionBuilderNodeRender).Condition.Copy, OptionConfiguration)
            Config.TransfuseLegs()
            SuperSubBaseAbstract.SaveToByKey(xmlLayout, "OptionConfiguration", Config.Save)
            Config = Nothing
        End If
        e.Add(xmlLayout)
    End Sub

    Private Sub ConditionForm_Advanced_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles MyBase.SizeChanged
        ' Keeps the properties panel 20 units narrower than the layout root and the DataForm at
        ' the panel's width.
        PanelPropertiesRoot.Width = LayoutRoot.ActualWidth - 20
        ConditionPropertyForm1.Width = PanelPropertiesRoot.Width

    End Sub

    Private Sub btnSaveCondition_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnSaveCondition.Click
        If Treeview1.Items.Count > 0 AndAlso Not Treeview1.Items.Item(0) Is Nothing Then
            ' The tree is re-rendered before CanSave is checked; any errors block export with a
            ' warning.
            FormatCuase()
            If DirectCast(CType(Treeview1.Items.Item(0), OptionBuilderNodeRender).Condition, OptionConfiguration).CanSave Then
                Dim Config As OptionConfiguration = DirectCast(CType(Treeview1.Items.Item(0), OptionBuilderNodeRender).Condition.Copy, OptionConfiguration)
                Config.TransfuseLegs()
                ' The order module is told about the configuration only when Export reports
                ' success.
                If Master.Applications.IO.Export(Config) Then
                    Master.Applications.Order.NotifyOptionConfigurationSaved(Config)
                End If
            Else
                MessageBox.Show("Can't save while any errors exist within configuration.", "Warning")
            End If
        End If
    End Sub

    Private Sub btnLoadCondition_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnLoadCondition.Click
        Dim LoadFrom As New OptionConfiguration
        ' The tree is replaced only when Import returns True; otherwise it is left unchanged.
        If Master.Applications.IO.Import(LoadFrom) Then
            LoadCondition(LoadFrom)
        End If
    End Sub

    Private Sub RemoveAllFromFormRoot()
        DirectCast(CType(Treeview1.Items.Item(0), OptionBuilderNodeRender), OptionBuilderNodeRender).RemoveAllMarkedForRemoval()
    End Sub
    Private Sub LoadCondition(c As OptionConfiguration)
        LoadCondition(c, False)
    End Sub
    Private Sub LoadCondition(c As OptionConfiguration, ByVal IgnoreMessages As Boolean)
        Try
            Treeview1.Items.Clear()
            ' On the just-cleared tree this creates a fresh root node and _RootCondition without
            ' adding a child, and raises the save and change events once before the load.
            AddCondition()
            Dim rootNode = CType(Treeview1.Items.Item(0), OptionBuilderNodeRender)
            rootNode.Items.Clear()
            ' The root copies the source's own settings, then its items are cleared so Import can
            ' rebuild each child as node plus condition together from a copy.
            rootNode.Condition.CopyFrom(c)
            rootNode.Condition.Items.Clear()

            For Each itm As OptionConfigurationBase In c.Items
                rootNode.Import(itm.Copy)
            Next
            Save()
            RaiseEvent OnAddCondition()
            RaiseEvent AfterAnyFormDataChange()
            FormatCuase()
        Catch ex As Exception
            ' Any failure while loading is reported unless the caller asked for silence.
            If Not IgnoreMessages Then MessageBox.Show("Items(s) couldn't be loaded properly.")
        End Try
    End Sub
    Private Sub OnDataFormChanged(sender As Object) Handles ConditionPropertyForm1.DataChanged
        FireConditionChanged(ConditionPropertyForm1.DataFormItem)
    End Sub
    Public Function HasItems() As Boolean
        Return Treeview1.Items.Count > 0
    End Function
    Private Sub FormatCuase()
        ' RenderAll starts from the single top node and runs only when the tree is non-empty.
        If HasItems() Then DirectCast(Treeview1.Items.Item(0), OptionBuilderNodeRender).RenderAll()
    End Sub

    Private Sub btnNewCondition_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnNewCondition.Click
        If Treeview1.Items.Count > 0 Then

            ' On Yes, removing the top node clears the whole tree, and AddCondition on the empty
            ' tree creates a fresh root; an empty tree skips the prompt entirely.
            If MessageBox.Show("Start new options form layout?", "Options Builder", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                RemoveCondition(CType(Treeview1.Items.Item(0), OptionBuilderNodeRender))
                AddCondition()
            End If

        End If

    End Sub

End Class
