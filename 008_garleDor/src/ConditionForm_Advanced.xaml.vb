' A WPF control for editing a tree of market conditions. The TreeView shows ConditionRenderer
' nodes built over _RootCondition, and ConditionPropertyForm1 edits the selected node. A
' right-click hit test records the target node in _cm_ObjItm, and both the context menu and the
' reflection-built More Actions submenu act on that node. Every tree change ends in Save, which
' only raises OnSave for the host, followed by OnAddCondition or OnRemoveCondition and then
' AfterAnyFormDataChange. GUID reissue runs as Initialize (fills Boxes), then HandleGUIDReissue
' calls, then Complete (clears Boxes). ToggleViews rearranges the grid, and the ILayout members
' persist the chosen view as XML.
Imports System
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Media.Animation
Imports System.Windows.Input
Imports System.Windows.Markup.XamlReader
Imports garleDor.UIHelper
Imports garleDor.Abstracts
Imports garleDor.Core
Imports garleDor.Addin
Imports garleDor.Interfaces
Imports garleDor.Data

Partial Public NotInheritable Class ConditionForm_Advanced
    Inherits System.Windows.Controls.UserControl
    Implements Interfaces.IHandleGUIDReissueEvents
    Implements Interfaces.ILayout
    Implements IDisposable

    ''' <summary>
    ''' The property form is created by its field initializer and stays collapsed until a non-root
    ''' node is selected. The More Actions submenu is filled by reflection here, once, before any
    ''' click can reach it.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Me.ConditionPropertyForm1.Visibility = Windows.Visibility.Collapsed
        Me.PanelPropertiesRoot.Children.Add(Me.ConditionPropertyForm1)
        setMenuExtendedExtended(Me.mnMoreActions)
        Me.mnMoreActions.Tag = "mnMoreActions"
    End Sub

#Region "Enumerators"

    ''' <summary>
    ''' ToggleViews reads this. Stacked places the tree, splitter and property area in rows 0 to 2
    ''' of column 0, and UpRight places them in columns 0 to 2 of row 0. SaveLayout stores the
    ''' integer value (Stacked 0, UpRight 1).
    ''' </summary>
    Public Enum EnumView
        Stacked
        UpRight
    End Enum

#End Region

#Region "EventHandlers/Events/Delegates"

    Public Event OnRemoveCondition()
    Public Event OnAddCondition()
    Public Event AfterAnyFormDataChange()
    Delegate Sub InvokeDelegate()
#End Region

#Region "Properties"
    Private _LayoutView As EnumView
    Public Property LayoutView() As EnumView
        Get
            Return Me._LayoutView
        End Get
        Set(ByVal value As EnumView)
            Me._LayoutView = value
        End Set
    End Property
    ''' <summary>
    ''' Passes straight through to the property form. Nothing is stored on this control.
    ''' </summary>
    Public Property AppendOptimizationControls() As Boolean
        Get
            Return ConditionPropertyForm1.AppendOptimizationControls
        End Get
        Set(ByVal value As Boolean)
            ConditionPropertyForm1.AppendOptimizationControls = value
        End Set
    End Property

#Region "ContextMenu Stuff"
    ' The node the context menu acts on: set by ItemRightClick, cleared after each action.
    Private _cm_ObjItm As ConditionRenderer
    ''' <summary>
    ''' Dispatches on the clicked item's Name and does nothing unless a right-click has recorded a
    ''' target. Only the add and paste branches set canRefresh. Cut and Delete go through
    ''' RemoveCondition, which saves and raises its own events, so refreshing here would raise the
    ''' events twice.
    ''' </summary>
    Private Sub MenuItem_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Me._cm_ObjItm Is Nothing Then Exit Sub
        Dim canRefresh As Boolean
        Dim strSender = CType(sender, System.Windows.Controls.MenuItem).Name
        Select Case strSender
            Case mnCut.Name
                Me._cm_ObjItm.CopyToClipBoard()
                ' RemoveCondition saves and raises the remove events itself, here and for Delete.
                RemoveCondition(Me._cm_ObjItm)
            ' Matched by a literal string rather than a field's Name. Renaming the XAML item would
            ' make this case fall through to Case Else.
            Case "mnNewAsParentFolder"
                Me._cm_ObjItm.AddAsParent(MarketCondition.EnumConditionTypes.Folder)
                canRefresh = True
            Case mnNewAsParent.Name
                Me._cm_ObjItm.AddAsParent()
                canRefresh = True
            Case mnNew.Name
                Me._cm_ObjItm.Add()
                canRefresh = True
            Case mnNewStrategyLink.Name
                Me._cm_ObjItm.AddNew(MarketCondition.EnumConditionTypes.StrategyLink)
                canRefresh = True
            Case mnNewFolder.Name
                Me._cm_ObjItm.AddNew(MarketCondition.EnumConditionTypes.Folder)
                canRefresh = True
            Case mnDelete.Name
                Me._cm_ObjItm.Condition.MarkForRemoval()
                RemoveCondition(Me._cm_ObjItm)
            Case mnCopy.Name
                Me._cm_ObjItm.CopyToClipBoard()
            Case mnPaste.Name
                Me._cm_ObjItm.PasteFromClipBoard(Me)
                canRefresh = True
            Case Else
        End Select

        ' Clearing the target means a later click with no new right-click exits at the top of this
        ' method.
        Me._cm_ObjItm = Nothing
        Me.ContextMenu1.IsOpen = False

        If canRefresh Then Refresh_Treeview()

    End Sub

    ''' <summary>
    ''' Save only raises OnSave. Listeners then receive OnAddCondition before
    ''' AfterAnyFormDataChange, and the context actions that add or move nodes reuse this same
    ''' sequence.
    ''' </summary>
    Private Sub Refresh_Treeview()
        Save()
        RaiseEvent OnAddCondition()
        RaiseEvent AfterAnyFormDataChange()
    End Sub

    ''' <summary>
    ''' Marks the event handled so it does not bubble further. The menu is placed with Canvas
    ''' attached properties at the mouse position taken relative to the root (GetPosition(Nothing)).
    ''' Extension items are rebuilt on every opening so they always match the current target.
    ''' </summary>
    Private Sub ShowContextMenu(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

        e.Handled = True

        Dim pos As Point = e.GetPosition(Nothing)

        SetExtendedContextMenus()

        If Me.ContextMenu1.Visibility <> Visibility.Visible Then Me.ContextMenu1.Visibility = Visibility.Visible
        Me.ContextMenu1.SetValue(Canvas.LeftProperty, pos.X)
        Me.ContextMenu1.SetValue(Canvas.TopProperty, pos.Y)
        pos = Nothing

        Me.ContextMenu1.IsOpen = True

    End Sub

    ''' <summary>
    ''' Walks the items from last to first, so removing one does not shift the items still to be
    ''' visited. Only items tagged "HandleContextMenuExtensions" are removed, and any that are
    ''' IDisposable are disposed first. Any exception ends the pass silently.
    ''' </summary>
    Private Sub clearExtendedContextMenuItems()
        Try
            Dim i As Integer
            Dim c As Control
            For i = Me.ContextMenu1.Items.Count - 1 To 0 Step -1
                c = CType(Me.ContextMenu1.Items(i), Control)
                If Not c.Tag = Nothing AndAlso c.Tag = "HandleContextMenuExtensions" Then
                    If TypeOf (c) Is IDisposable Then CType(c, IDisposable).Dispose()
                    Me.ContextMenu1.Items.Remove(c)
                End If
            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Extension items come from the target condition's Input when it implements
    ''' IExtendContentMenu. A tagged separator goes in front of them, and every added item gets the
    ''' same tag so the next clearExtendedContextMenuItems removes them. A null or empty list adds
    ''' nothing, not even the separator.
    ''' </summary>
    Private Sub SetExtendedContextMenus()
        clearExtendedContextMenuItems()
        If Me._cm_ObjItm Is Nothing Then Exit Sub
        Try
            Dim c As InputBase = Me._cm_ObjItm.Condition.Input
            If Not c Is Nothing AndAlso TypeOf (c) Is IExtendContentMenu Then
                Dim m As List(Of MenuItem) = CType(c, IExtendContentMenu).GetExtendedContextMenu()
                If m IsNot Nothing AndAlso m.Any Then
                    Dim sp As New Separator With {.Tag = "HandleContextMenuExtensions"}
                    Me.ContextMenu1.Items.Add(sp)
                    m.ForEach(Sub(x)
                                  x.Tag = "HandleContextMenuExtensions"
                                  Me.ContextMenu1.Items.Add(x)
                              End Sub)
                    sp = Nothing
                End If
                c = Nothing
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Records the target node, then shows each standard item only when the renderer allows that
    ''' action. The two new-as-parent items are not touched here.
    ''' </summary>
    Private Sub ItemRightClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

        Me.ContextMenu1.IsOpen = False
        If sender Is Nothing Then Exit Sub

        Me._cm_ObjItm = CType(sender, ConditionRenderer)

        Me.mnNew.Visibility = ToVisibilityCollasped(Me._cm_ObjItm.CanAdd())
        Me.mnNewFolder.Visibility = ToVisibilityCollasped(Me._cm_ObjItm.CanAddFolder())

        Me.mnCopy.Visibility = ToVisibilityCollasped(Me._cm_ObjItm.CanCopyToClipBoard())
        Me.mnCut.Visibility = ToVisibilityCollasped(Me._cm_ObjItm.CanCutToClipBoard())
        Me.mnPaste.Visibility = ToVisibilityCollasped(Me._cm_ObjItm.CanPasteFromClipBoard())


        Me.mnDelete.Visibility = ToVisibilityCollasped(Me._cm_ObjItm.CanDelete())

        ' Separator1 shows when copy or cut is visible, or when delete is visible. Example: copy
        ' and cut hidden with delete visible gives Not(True AndAlso True) OrElse True, so it is
        ' visible. All three hidden gives False OrElse False, so it collapses.
        Me.Separator1.Visibility = ToVisibilityCollasped(Not (Me.mnCopy.Visibility <> Visibility.Visible AndAlso Me.mnCut.Visibility <> Visibility.Visible) OrElse Me.mnDelete.Visibility = Visibility.Visible)
        Me.Separator2.Visibility = ToVisibilityCollasped(Me.mnPaste.Visibility = Visibility.Visible)

        ShowContextMenu(sender, e)


    End Sub
#End Region

#End Region

#Region "Methods"
#Region "Misc"

    ''' <summary>
    ''' Another pass-through to the property form, read and written only there.
    ''' </summary>
    Friend Property SupportsConditionFromOrderQuote() As Boolean
        Get
            Return ConditionPropertyForm1.SupportsConditionFromOrderQuote
        End Get
        Set(ByVal value As Boolean)
            ConditionPropertyForm1.SupportsConditionFromOrderQuote = value
        End Set
    End Property

    Friend ReadOnly Property Master() As Core.MasterApplication
        Get
            Return MasterHolder.GetMaster
        End Get
    End Property

    ''' <summary>
    ''' Each public method marked ActionExt is found by setMenuExtendedExtended and invoked by name
    ''' from the More Actions submenu, with Title as the menu text. These methods act on the last
    ''' right-clicked node in _cm_ObjItm, do not clear it, and swallow exceptions. Replicate copies
    ''' the node once and then pastes it into its parent as many times as entered.
    ''' </summary>
    <ActionExt(Title:="Replicate")> _
    Public Sub MoreActionsMenu_Replicate()

        ' A parent that is not a ConditionRenderer makes the cast below throw, and the catch then
        ' ends the action.
        If Me._cm_ObjItm Is Nothing OrElse Me._cm_ObjItm.Parent Is Nothing OrElse Not Me._cm_ObjItm.CanCopyToClipBoard Then Exit Sub
        Try

            Dim parent As ConditionRenderer = CType(Me._cm_ObjItm.Parent, ConditionRenderer)
            Dim v = WindowsInputBox.ShowInput("How many times?", "Strategy Replication", "5")
            Dim value As String = v.Value

            ' Needs OK and a numeric entry. Example: "3" pastes three siblings and then refreshes.
            ' "0" or a negative number skips the loop, but the refresh still runs. CInt rounds a
            ' fractional entry such as "2.6" to 3.
            If v.Result = System.Windows.Forms.DialogResult.OK AndAlso IsNumeric(value) Then
                Dim count As Int32 = CInt(value)
                Me._cm_ObjItm.CopyToClipBoard()
                For c As Integer = 0 To count - 1
                    parent.PasteFromClipBoard(Me)
                Next
                Refresh_Treeview()
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Marks every direct child and lets the renderer drop the marked ones in a single pass. Deeper
    ''' descendants go with their removed parents.
    ''' </summary>
    <ActionExt(Title:="Delete Child Items")> _
    Public Sub MoreActionsMenu_DeleteChildItems()

        If Me._cm_ObjItm Is Nothing OrElse Me._cm_ObjItm.Items.Count = 0 Then Exit Sub

        Try

            For Each c As ConditionRenderer In Me._cm_ObjItm.Items
                c.Condition.MarkForRemoval()
            Next
            Me._cm_ObjItm.RemoveAllMarkedForRemoval()
            Refresh_Treeview()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Copies each child into this node's parent, so the children become this node's siblings, and
    ''' then removes them from this node. Nothing happens for a top node whose Parent is not a
    ''' ConditionRenderer.
    ''' </summary>
    <ActionExt(Title:="Move Children To Parent's Parent")> _
    Public Sub MoreActionsMenu_MoveChildrenToParent()

        If Me._cm_ObjItm Is Nothing OrElse Me._cm_ObjItm.Parent Is Nothing OrElse TypeOf (Me._cm_ObjItm.Parent) IsNot ConditionRenderer Then
            Exit Sub
        End If
        Try

            Dim parent As ConditionRenderer = CType(Me._cm_ObjItm.Parent, ConditionRenderer)
            For Each c As ConditionRenderer In Me._cm_ObjItm.Items
                c.CopyToClipBoard()
                parent.PasteFromClipBoard()
            Next
            ' Marking and removal wait until every child has been copied, so Items is not changed
            ' while the first loop enumerates it.
            For Each c As ConditionRenderer In Me._cm_ObjItm.Items
                c.Condition.MarkForRemoval()
            Next

            Me._cm_ObjItm.RemoveAllMarkedForRemoval()

            Refresh_Treeview()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The new folder is taken to be the last item after AddNew. The loop stops at Count - 2 to
    ''' leave the folder out. Example: with 3 children, AddNew gives 4 items, the folder sits at
    ''' index 3, and indexes 0 to 2 are copied into it and marked.
    ''' </summary>
    <ActionExt(Title:="Move Children To Sub Folder")> _
    Public Sub MoreActionsMenu_MoveChildrenToSubFolder()

        If Me._cm_ObjItm Is Nothing OrElse Me._cm_ObjItm.Items.Count = 0 Then
            Exit Sub
        End If
        Try

            Me._cm_ObjItm.AddNew(MarketCondition.EnumConditionTypes.Folder)
            Dim c = Me._cm_ObjItm.Items.Count
            Dim newFolder As ConditionRenderer = CType(Me._cm_ObjItm.Items.Item(c - 1), ConditionRenderer)


            For i As Integer = 0 To Me._cm_ObjItm.Items.Count - 2
                CType(Me._cm_ObjItm.Items.Item(i), ConditionRenderer).CopyToClipBoard()
                newFolder.PasteFromClipBoard()
                CType(Me._cm_ObjItm.Items.Item(i), ConditionRenderer).Condition.MarkForRemoval()
            Next

            ' Removal runs after the loop so the indexes above stay valid while the loop is
            ' running.
            Me._cm_ObjItm.RemoveAllMarkedForRemoval()
            Refresh_Treeview()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Clears the children of the result of Copy before it goes to the clipboard, so a later paste
    ''' brings in only this single node.
    ''' </summary>
    <ActionExt(Title:="Copy Single...Ignore Children")> _
    Public Sub MoreActionsMenu_CopySingleAndIgnoreChildren()
        If Me._cm_ObjItm Is Nothing Then Exit Sub
        Try
            Dim s As MarketCondition = CType(Me._cm_ObjItm.Condition.Copy, MarketCondition)
            s.Items.Clear()
            Helpers.ClipboardHelper.SetText(s)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Pastes the clipboard into the target's parent and removes the target only if the paste added
    ''' something. Example: the parent has 2 items, the paste makes 3, and the target is removed,
    ''' leaving 2. A failed or empty paste leaves the tree unchanged.
    ''' </summary>
    <ActionExt(Title:="Delete and Paste")> _
    Public Sub MoreActionsMenu_DeletePaste()
        If Me._cm_ObjItm Is Nothing Then Exit Sub

        Try

            ' A parent that is not a ConditionRenderer makes this cast throw, and the catch exits.
            ' A Nothing parent fails the TypeOf test on the next line.
            Dim parent As ConditionRenderer = CType(Me._cm_ObjItm.Parent, ConditionRenderer)
            If TypeOf (parent) Is ConditionRenderer Then
                Dim currentCount = parent.Items.Count
                parent.PasteFromClipBoard(Me)
                If currentCount < parent.Items.Count Then
                    Me._cm_ObjItm.Condition.MarkForRemoval()
                    parent.RemoveAllMarkedForRemoval()
                    Refresh_Treeview()
                End If
            End If

        Catch ex As Exception
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Scans the public methods (GetMethods with no flags) for a directly declared ActionExt and
    ''' copies the method name onto the attribute. It then adds one MenuItemExtended per method,
    ''' ordered by Title. The method name goes into Tag because mnMoreActions_OnItemClick looks the
    ''' method up by that string.
    ''' </summary>
    Private Sub setMenuExtendedExtended(ByVal mnCurrent As MenuItem)
        Dim m As MenuItemExtended
        Dim al As New List(Of ActionExt)
        Dim act As ActionExt
        For Each meth In Me.GetType.GetMethods()
            Try
                If meth.GetCustomAttributes(GetType(ActionExt), False).Any Then
                    act = CType(meth.GetCustomAttributes(GetType(ActionExt), False)(0), ActionExt)
                    If act IsNot Nothing Then
                        act.MethodName = meth.Name
                        al.Add(act)
                    End If
                End If

            Catch ex As Exception
            End Try
        Next

        al.OrderBy(Function(x) x.Title).ToList.ForEach(Sub(x)

                                                           m = New MenuItemExtended
                                                           m.Content = x.Title
                                                           m.Tag = x.MethodName
                                                           AddHandler m.Click, AddressOf mnMoreActions_OnItemClick
                                                           mnCurrent.Items.Add(m)

                                                       End Sub)

    End Sub

#End Region

#Region "Handle GUID Reissue"

    ''' <summary>
    ''' Raised before Boxes is updated, so handlers see the reissue before this control's mappings
    ''' change.
    ''' </summary>
    Public Event OnHandleGUIDReissue(ByVal OldGUID As String, ByVal NewGUID As String)

    ''' <summary>
    ''' Works only on the BoxInputs gathered by Initialize, and with an empty Boxes it only raises
    ''' the event. For each mapping that matches OldGUID it appends a copy, with copied Input and
    ''' Addin, whose SourceGUID is NewGUID. The original mapping is kept, so the box then maps both
    ''' GUIDs.
    ''' </summary>
    Public Sub HandleGUIDReissue(ByVal OldGUID As String, ByVal NewGUID As String) Implements Interfaces.IHandleGUIDReissueEvents.HandleGUIDReissue
        RaiseEvent OnHandleGUIDReissue(OldGUID, NewGUID)

        If Boxes.Any Then
            Dim DataWithSameGUIDOldGUID = Boxes.Where(Function(b) b.MappedProperties.Any(Function(p) p.IsMatchTypeByGUID(OldGUID))).ToList
            DataWithSameGUIDOldGUID.ForEach(Sub(p)

                                                ' Materialised with ToList because MappedProperties
                                                ' is appended to after the loop.
                                                Dim DataWithSameGUIDOldGUID2 = p.MappedProperties.Where(Function(z) z.IsMatchTypeByGUID(OldGUID)).ToList
                                                Dim n As New List(Of PropertyMappingReference)
                                                For Each d In DataWithSameGUIDOldGUID2
                                                    n.Add(d.Copy())
                                                    If d.Input IsNot Nothing Then n.Last.Input = d.Input.Copy
                                                    If d.Addin IsNot Nothing Then n.Last.Addin = d.Addin.Copy
                                                    n.Last.SourceGUID = NewGUID
                                                Next

                                                p.MappedProperties.AddRange(n)


                                            End Sub)
        End If


    End Sub

    Private _Inputs As List(Of BoxInput)
    ''' <summary>
    ''' Created lazily on first access and shared by Initialize, HandleGUIDReissue and Complete.
    ''' </summary>
    Private ReadOnly Property Boxes() As List(Of BoxInput)
        Get
            If Me._Inputs Is Nothing Then Me._Inputs = New List(Of BoxInput)
            Return Me._Inputs
        End Get
    End Property

    ''' <summary>
    ''' Starts from the last right-clicked node and climbs to its highest ConditionRenderer
    ''' ancestor. When no target is recorded, parent stays Nothing and nothing is collected. After
    ''' MenuItem_Click or RemoveCondition clear the target, Boxes therefore stays empty.
    ''' </summary>
    Public Sub Initialize() Implements Interfaces.IHandleGUIDReissueEvents.Initialize


        Me.Boxes.Clear()
        Dim parent As ConditionRenderer = Me._cm_ObjItm
        If parent Is Nothing Then
            parent = Me._cm_ObjItm
        Else
            ' Loops while parent.Parent is a ConditionRenderer. The inner test repeats the same
            ' check.
            While Not (parent.Parent Is Nothing OrElse Not TypeOf (parent.Parent) Is ConditionRenderer)
                If Not parent.Parent Is Nothing AndAlso TypeOf (parent.Parent) Is ConditionRenderer Then
                    parent = CType(parent.Parent, ConditionRenderer)
                End If
            End While

        End If
        ' GetMappedMarketData looks only at descendants, so the starting node's own Input is never
        ' added.
        GetMappedMarketData(parent, Boxes)

    End Sub
    ''' <summary>
    ''' Depth-first walk. It adds each child whose Input is a BoxInput with at least one mapping,
    ''' and recurses into every child whether or not that child was added.
    ''' </summary>
    Private Sub GetMappedMarketData(ByVal cr As ConditionRenderer, ByVal lb As List(Of BoxInput))
        If cr IsNot Nothing Then
            For Each IRR As ConditionRenderer In cr.Items
                If TypeOf (IRR.Condition.Input) Is BoxInput AndAlso (CType(IRR.Condition.Input, BoxInput).MappedProperties.Any) Then lb.Add(CType(IRR.Condition.Input, BoxInput))
                GetMappedMarketData(IRR, lb)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Ends the reissue pass so stale boxes are not reused by the next one.
    ''' </summary>
    Public Sub Complete() Implements Interfaces.IHandleGUIDReissueEvents.Complete
        Me.Boxes.Clear()
    End Sub

#End Region

#Region "Conditions"

    ''' <summary>
    ''' WithEvents is needed for the Handles clauses on OnAddMarketCondition, OnConditionChanged and
    ''' OnLinkStrategy.
    ''' </summary>
    Private WithEvents ConditionPropertyForm1 As New ConditionPropertyForm


    ''' <summary>
    ''' Checks the condition model, not the TreeView items.
    ''' </summary>
    Friend Function HasRootConditions() As Boolean
        Return Me._RootCondition.Items.Count > 0
    End Function

    Private _RootCondition As New MarketCondition
    Friend ReadOnly Property RootCondition() As MarketCondition
        Get
            Return _RootCondition
        End Get
    End Property

    ''' <summary>
    ''' Applied after every load, so the root is always a combined OR group flagged as a system
    ''' root. ImportCondition relies on IsRootSystemType to import only the children of such a root.
    ''' </summary>
    Sub FormatConditionRoot()
        With Me._RootCondition
            .ConditionGroup = MarketCondition.EnumConditionGroup.Combined
            .ActionType = MarketCondition.EnumActionTypes.OR_
            .IsRootSystemType = True
        End With
    End Sub

    ''' <summary>
    ''' Keeps the same root object and copies c into it, so existing references to RootCondition
    ''' stay valid. A null c gives an empty root titled "Root". In VB, a Title equal to Nothing
    ''' includes "", which also becomes "Root". FormatConditionRoot then overrides whatever group,
    ''' action and root flag c carried.
    ''' </summary>
    Friend Sub LoadConditionAsRoot(ByVal c As MarketCondition)

        ' Sets the flag that OnSelectedItemChanged checks while the tree is cleared and rebuilt.
        Me._ignore_event_selecteditemchanged = True
        Me.Treeview1.Items.Clear()
        Me._RootCondition.Clear()
        If c Is Nothing Then
            Me._RootCondition.Title = "Root"
        Else
            Me._RootCondition.CopyFrom(c)
            If c.Title = Nothing Then Me._RootCondition.Title = "Root"
        End If
        Me._RootCondition.UpdateStrategyLinks()
        FormatConditionRoot()
        Me.Treeview1.Items.Clear()
        Me.Treeview1.Items.Add(New ConditionRenderer(Me._RootCondition, Nothing))
        Me._ignore_event_selecteditemchanged = False

    End Sub

    ''' <summary>
    ''' Each item is rebuilt from its own Save output, so the root holds new MarketCondition objects
    ''' rather than the collection's instances. Unlike LoadConditionAsRoot, this does not set the
    ''' selection flag or the title.
    ''' </summary>
    Friend Sub LoadSystemConditions(ByVal c As System.Collections.ObjectModel.ObservableCollection(Of MarketCondition))

        Me.Treeview1.Items.Clear()
        Me._RootCondition.Clear()
        FormatConditionRoot()
        For Each item In c
            Me._RootCondition.Add(New MarketCondition(item.Save))
        Next
        Me.Treeview1.Items.Clear()
        Me.Treeview1.Items.Add(New ConditionRenderer(Me._RootCondition, Nothing))

    End Sub

    ''' <summary>
    ''' Unlike the other loaders, this replaces the root object itself. The root stays hidden, and
    ''' its first two items (global, then custom) become two separate top-level nodes.
    ''' </summary>
    Friend Sub LoadConditionsFromMaster()
        'load the standard and custom conditions
        'the master passes the contents of these condition to the RootCondition

        Me._RootCondition = Me.Master.Applications.Conditions.CreateNewRootCondition
        Me._RootCondition.Add(New MarketCondition(Me.Master.Applications.Conditions.GetGlobalConditon.Save))
        Me._RootCondition.Add(New MarketCondition(Me.Master.Applications.Conditions.GetCustomConditon.Save))
        Me.Treeview1.Items.Clear()
        Me.Treeview1.Items.Add(New ConditionRenderer(Me._RootCondition.Items(0), Nothing))
        Me.Treeview1.Items.Add(New ConditionRenderer(Me._RootCondition.Items(1), Nothing))

    End Sub


    ''' <summary>
    ''' When nothing is selected and there is only one top node, that node is selected first, so a
    ''' single tree never asks the user to pick an item.
    ''' </summary>
    Friend Sub AddCondition()
        If Me.Treeview1.SelectedItem Is Nothing AndAlso Me.Treeview1.Items.Count = 1 Then
            CType(Me.Treeview1.Items(0), TreeViewItem).IsSelected = True
        End If
        If Me.Treeview1.SelectedItem Is Nothing Then
            ShowSelectItem()
        Else
            CType(Me.Treeview1.SelectedItem, ConditionRenderer).Add()
            Save()
            RaiseEvent OnAddCondition()
            RaiseEvent AfterAnyFormDataChange()
        End If

    End Sub

    ''' <summary>
    ''' Handles additions requested by the property form and adds c under the selection. There is no
    ''' auto-select here.
    ''' </summary>
    Private Sub AddCondition(ByVal c As MarketCondition) Handles ConditionPropertyForm1.OnAddMarketCondition
        If Me.Treeview1.SelectedItem Is Nothing Then
            ShowSelectItem()
        Else

            CType(Me.Treeview1.SelectedItem, ConditionRenderer).AddNew(c)
            Save()
            RaiseEvent OnAddCondition()
            RaiseEvent AfterAnyFormDataChange()
        End If

    End Sub

    Private Sub ShowSelectItem()
        MessagePlusBox.Show("Please select item to add child.")
    End Sub

    ''' <summary>
    ''' Extension items are cleared first because they belong to the node being removed. When r has
    ''' a parent, r is marked and the parent removes its marked children. Save and both events fire
    ''' either way, and the context target is cleared.
    ''' </summary>
    Friend Sub RemoveCondition(ByVal r As ConditionRenderer)
        Me.clearExtendedContextMenuItems()
        If r Is Nothing Then Exit Sub
        If Not r.Parent Is Nothing Then
            Dim p As ConditionRenderer = CType(r.Parent, ConditionRenderer)
            r.Condition.MarkForRemoval()
            p.RemoveAllMarkedForRemoval()
        End If
        r = Nothing
        Me._cm_ObjItm = Nothing
        Me.Save()
        RaiseEvent OnRemoveCondition()
        RaiseEvent AfterAnyFormDataChange()

    End Sub

    ''' <summary>
    ''' Clears the context target before removing the selected node.
    ''' </summary>
    Friend Sub RemoveCondition()
        Me._cm_ObjItm = Nothing
        If Me.Treeview1.SelectedItem Is Nothing Then
            ShowSelectItem()
        Else
            RemoveCondition(CType(Me.Treeview1.SelectedItem, ConditionRenderer))
        End If

    End Sub

    ''' <summary>
    ''' WithEvents moves the PropertyChanged subscription to each newly selected condition when this
    ''' field is reassigned.
    ''' </summary>
    Private WithEvents _SelectedMarketCondition As MarketCondition


    Private Sub Treeview1_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Treeview1.MouseDown
        Try
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Hit-tests at the click point and climbs Parent until a ConditionRenderer is found. c is
    ''' Object, so .Parent is resolved late, and an element without that member ends in the catch. A
    ''' click that reaches no renderer opens no menu.
    ''' </summary>
    Private Sub Treeview1_MouseRightButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Treeview1.MouseRightButtonDown

        e.Handled = True
        Me.ContextMenu1.IsOpen = False
        Try
            Dim c As Object = Me.Treeview1.InputHitTest(e.GetPosition(Me.Treeview1))
            If c Is Nothing Then Exit Sub
            While c.Parent IsNot Nothing
                c = c.Parent
                If TypeOf (c) Is ConditionRenderer Then
                    Exit While
                End If
            End While
            If Not TypeOf (c) Is ConditionRenderer Then Exit Sub
            If c IsNot Nothing Then ItemRightClick(c, e)
        Catch ex As Exception
        End Try


    End Sub

#Region "More Actions Menu Handler"


    ''' <summary>
    ''' GetMethod without flags finds public methods only, which matches the discovery done in
    ''' setMenuExtendedExtended. The actions take no parameters, so Nothing is passed. Errors,
    ''' including those thrown inside the invoked action, are swallowed.
    ''' </summary>
    Private Sub mnMoreActions_OnItemClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim clickedItem As MenuItemExtended = CType(sender, MenuItemExtended)
        Try
            Dim m As System.Reflection.MethodInfo = Me.GetType().GetMethod(CStr(clickedItem.Tag))
            If Not m Is Nothing Then m.Invoke(Me, Nothing)

        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Treeview1"

    ''' <summary>
    ''' Deferred to Background priority, so the handler reads SelectedItem after the TreeView has
    ''' finished its own selection work, not from e.NewValue.
    ''' </summary>
    Private Sub TreeView1_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles Treeview1.SelectedItemChanged
        Dispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.Background, New InvokeDelegate(AddressOf OnSelectedItemChanged))
    End Sub

    ''' <summary>
    ''' With no selection, the root info panel shows and only Add stays enabled. A top-level node
    ''' also shows the root info panel, while any deeper node loads into the property form through
    ''' StartNew. Any exception falls back to the root info panel.
    ''' </summary>
    Private Sub OnSelectedItemChanged()
        If Me._ignore_event_selecteditemchanged Then Exit Sub
        Try
            If Me.Treeview1.SelectedItem Is Nothing Then
                Me.PanelConditionRootInfo.Visibility = Windows.Visibility.Visible
                Me.ConditionPropertyForm1.Visibility = Windows.Visibility.Collapsed
                Me.btnRemoveCondition.IsEnabled = False
                Me.btnAddCondition.IsEnabled = True
                Me.btnSaveCondition.IsEnabled = False
                Me.btnLoadCondition.IsEnabled = False
            Else

                ' Top-level items have the TreeView itself as Parent, and that is what marks a
                ' root here.
                Dim bIsRoot As Boolean = CType(Me.Treeview1.SelectedItem, TreeViewItem).Parent Is Me.Treeview1

                ' Reassigning this field re-hooks PropertyChanged, so edits to the newly selected
                ' condition raise OnConditionChanged.
                Me._SelectedMarketCondition = CType(Me.Treeview1.SelectedItem, ConditionRenderer).Condition
                Me.btnRemoveCondition.IsEnabled = CType(Me.Treeview1.SelectedItem, ConditionRenderer).Condition.CanDelete
                Me.btnAddCondition.IsEnabled = True
                Me.btnSaveCondition.IsEnabled = True
                Me.btnLoadCondition.IsEnabled = True

                Me.PanelConditionRootInfo.Visibility = If(bIsRoot, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
                Me.ConditionPropertyForm1.Visibility = If(bIsRoot, Windows.Visibility.Collapsed, Windows.Visibility.Visible)
                Me.ConditionPropertyForm1.StartNew(CType(Me.Treeview1.SelectedItem, ConditionRenderer).Condition)
            End If

        Catch ex As Exception
            Me.PanelConditionRootInfo.Visibility = Windows.Visibility.Visible
            Me.ConditionPropertyForm1.Visibility = Windows.Visibility.Collapsed
        End Try
    End Sub

    Private Sub btnAddCondition_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAddCondition.Click
        AddCondition()

    End Sub

    Private Sub btnRemoveCondition_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRemoveCondition.Click
        RemoveCondition()
    End Sub

#End Region

#End Region

#Region "Splitter"

    Private Sub grsplSplitter_DragCompleted(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragCompletedEventArgs) Handles grsplSplitter.DragCompleted

    End Sub


    Private Sub grsplSplitter_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles grsplSplitter.MouseEnter
        ' The splitter shows at 0.8 while hovered and fades to 0.01 when the pointer leaves.
        Me.grsplSplitter.Opacity = 0.8
    End Sub

    Private Sub grsplSplitter_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles grsplSplitter.MouseLeave
        Me.grsplSplitter.Opacity = 0.01
    End Sub
#End Region

#Region "Save"

    Friend Event OnSave()
    ''' <summary>
    ''' Persistence belongs to whoever handles OnSave. This control stores nothing itself.
    ''' </summary>
    Friend Sub Save()
        RaiseEvent OnSave()
    End Sub

#End Region

#Region "ConditionPropertyForm1"


    Private _ignore_event_selecteditemchanged As Boolean

#End Region

#Region "OnConditionChanged"
    Public Event OnConditionChanged(ByVal c As MarketCondition)

    ''' <summary>
    ''' Forwards changes from the property form to the same events that PropertyChanged on the
    ''' selected condition raises. The Errors returned by IsValid are not used here.
    ''' </summary>
    Private Sub ConditionPropertyForm1_OnConditionChanged(ByVal A As MarketCondition) Handles ConditionPropertyForm1.OnConditionChanged
        RaiseConditionChangedEvents(A)
        IsValid()

    End Sub

    Private Sub RaiseConditionChangedEvents(ByVal A As MarketCondition)
        RaiseEvent OnConditionChanged(A)
        RaiseEvent AfterAnyFormDataChange()
    End Sub
#End Region

#Region "Resource Management"
    ' Track whether Dispose has been called.
    Private bHasDisposed As Boolean

    ' Do not make this method virtual.
    ' A derived class should not be able to override this method.
    Protected Sub Dispose(ByVal disposing As Boolean)
        ' Check to see if Dispose has already been called.
        If Not Me.bHasDisposed Then
            ' If disposing equals true, dispose all managed
            ' and unmanaged resources.
            If disposing Then
                ' Dispose managed resources.
                Me.ConditionPropertyForm1.Dispose()
                Me.ContextMenu1.IsOpen = False
            End If
            ' LayoutRoot is emptied whether or not disposing is True, but only on the first call
            ' because of bHasDisposed.
            Me.LayoutRoot.Children.Clear()
        End If


        Me.bHasDisposed = True

    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose

        Dispose(True)
        ' This object will be cleaned up by the Dispose method.
        ' Therefore, you should call GC.SupressFinalize to
        ' take this object off the finalization queue
        ' and prevent finalization code for this object
        ' from executing a second time.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "ILayout"

    ''' <summary>
    ''' Looks for a child element named for this control. If it is missing, the current view is
    ''' kept. The current value is also passed as the default for a missing attribute.
    ''' </summary>
    Public Sub LoadLayout(e As Xml.Linq.XElement) Implements Interfaces.ILayout.LoadLayout
        Dim x = e.Element(SuperSubBaseAbstract.GetXElementName(Me))
        If x IsNot Nothing Then LayoutView = CType(SuperSubBaseAbstract.LoadAttributeShared(x, "LayoutView", Me.LayoutView), Integer)
    End Sub

    Public Sub SaveLayout(e As Xml.Linq.XElement) Implements Interfaces.ILayout.SaveLayout
        Dim x = SuperSubBaseAbstract.CreateNewXElement(Me)
        ' Stored as its integer value, which LoadLayout converts back to EnumView.
        SuperSubBaseAbstract.SaveAttributeShared(x, "LayoutView", CType(LayoutView, Integer))
        e.Add(x)
    End Sub

#End Region

#End Region

#Region " Events "

    ''' <summary>
    ''' Applies the current LayoutView, possibly restored by LoadLayout, once the control is loaded.
    ''' ToggleViews sets absolute grid positions, so repeated Loaded events give the same result.
    ''' </summary>
    Private Sub ConditionForm_Advanced_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Me.btnToggleView.IsEnabled = True
        ToggleViews()
    End Sub

    Private Sub ConditionForm_Advanced_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged

    End Sub

    Private Sub _SelectedMarketCondition_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _SelectedMarketCondition.PropertyChanged
        RaiseConditionChangedEvents(Me._SelectedMarketCondition)
    End Sub

#Region "Save and Load Conditions"

    Private Sub btnSaveCondition_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveCondition.Click
        ' Exports whichever condition was last selected in the tree.
        MasterHolder.GetMaster.Applications.IO.Export(Me._SelectedMarketCondition)
    End Sub

    Private Sub btnLoadCondition_Click(sender As Object, e As RoutedEventArgs) Handles btnLoadCondition.Click
        Dim c As New MarketCondition
        ' The condition is imported only when Import reports True.
        If MasterHolder.GetMaster.Applications.IO.Import(c) = True Then
            ImportCondition(c)
        End If
    End Sub

    Private Sub ClearAllMarkForRemove()
        ' Uses only the first top-level node, so with LoadConditionsFromMaster the second
        ' top-level node is not included.
        CType(Me.Treeview1.Items(0), ConditionRenderer).RemoveAllMarkedForRemoval()
    End Sub

    ''' <summary>
    ''' The link location is set on A before B replaces the selected node's content (bClearSelected
    ''' = True). A is then told that its linked strategy changed.
    ''' </summary>
    Private Sub ConditionPropertyForm1_OnLinkStrategy(ByVal A As MarketCondition, ByVal B As MarketCondition, ByVal C As IOImportExportArgument) Handles ConditionPropertyForm1.OnLinkStrategy

        A.StrategyLinkLocation = C.Path
        ImportCondition(B, True)
        A.UpdateStrategyLinkModifed()
    End Sub

    ''' <summary>
    ''' GUIDs are reissued first, so imported copies do not share identifiers with nodes already in
    ''' the tree. A system root is unpacked and only its items are added, while anything else is
    ''' added whole. With nothing selected the cast yields Nothing, the call throws, and the message
    ''' below is shown.
    ''' </summary>
    Private Sub ImportCondition(ByVal clip As MarketCondition, Optional ByVal bClearSelected As Boolean = False)
        Try
            clip.ReIssueGUID()

            If bClearSelected Then CType(Me.Treeview1.SelectedItem, ConditionRenderer).Clear()
            If clip.IsRootSystemType Then
                For Each item As MarketCondition In clip.Items
                    CType(Me.Treeview1.SelectedItem, ConditionRenderer).Import(CType(item.Copy, MarketCondition))
                Next
            Else
                CType(Me.Treeview1.SelectedItem, ConditionRenderer).Import(CType(clip.Copy, MarketCondition))
            End If

            Me.Save()
            RaiseEvent OnAddCondition() 'To modify application or view
            RaiseEvent AfterAnyFormDataChange()
        Catch ex As Exception
            System.Windows.MessageBox.Show("Condition(s) couldn't be loaded properly.")
        End Try


    End Sub

#End Region

#Region "Create/update condition node in treeview"

    Private Sub mnNewFolder_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnNewFolder.Click

    End Sub

#End Region

    ''' <summary>
    ''' Returns an empty Errors when there is no root or the root reports valid. Otherwise it
    ''' returns the root's errors.
    ''' </summary>
    Public Function IsValid() As Errors
        Dim err As New Errors
        If Me.RootCondition IsNot Nothing AndAlso Not Me.RootCondition.IsValid() Then
            err.Add(Me.RootCondition.Errors)
        End If
        Return err
    End Function

    ''' <summary>
    ''' Must run before the hosting dialog closes so that strategy links set to auto-publish on exit
    ''' are published from the current root.
    ''' </summary>
    Public Sub ProcessPreDialogCloseEvents()
        Me.Master.Applications.Strategy.PublishStrategyLinksSupportingAutoPublishOnExit(Me.RootCondition)
    End Sub

    ''' <summary>
    ''' Switches to the other view and applies it at once. LayoutView is saved later through
    ''' SaveLayout.
    ''' </summary>
    Private Sub btnToggleView_Click(sender As Object, e As RoutedEventArgs) Handles btnToggleView.Click
        Select Case Me.LayoutView
            Case EnumView.Stacked
                LayoutView = EnumView.UpRight
            Case EnumView.UpRight
                LayoutView = EnumView.Stacked
        End Select
        ToggleViews()
    End Sub

    ''' <summary>
    ''' Stacked puts the three elements in rows 0 to 2 of column 0, each spanning 3 columns, and
    ''' gives the tree row a MinHeight of 100. UpRight puts them in columns 0 to 2 of row 0, each
    ''' spanning 3 rows. RowTree.MinHeight is set only in Stacked and is left unchanged by UpRight.
    ''' </summary>
    Private Sub ToggleViews()
        Dim columnSpan, rowSpan As Integer
        Select Case Me.LayoutView
            Case EnumView.Stacked
                Me.RowTree.MinHeight = 100
                columnSpan = 3
                rowSpan = 1

                Grid.SetRow(Me.Treeview1, 0)
                Grid.SetRow(Me.grsplSplitter, 1)
                Grid.SetRow(Me.ScrollView1, 2)

                Grid.SetColumn(Me.Treeview1, 0)
                Grid.SetColumn(Me.grsplSplitter, 0)
                Grid.SetColumn(Me.ScrollView1, 0)
            Case EnumView.UpRight

                columnSpan = 1
                rowSpan = 3

                Grid.SetRow(Me.Treeview1, 0)
                Grid.SetRow(Me.grsplSplitter, 0)
                Grid.SetRow(Me.ScrollView1, 0)


                Grid.SetColumn(Me.Treeview1, 0)
                Grid.SetColumn(Me.grsplSplitter, 1)
                Grid.SetColumn(Me.ScrollView1, 2)

        End Select
        Grid.SetColumnSpan(Me.grsplSplitter, columnSpan)
        Grid.SetColumnSpan(Me.Treeview1, columnSpan)
        Grid.SetColumnSpan(Me.ScrollView1, columnSpan)
        Grid.SetRowSpan(Me.grsplSplitter, rowSpan)
        Grid.SetRowSpan(Me.Treeview1, rowSpan)
        Grid.SetRowSpan(Me.ScrollView1, rowSpan)
        ' Rectangle1 copies ScrollView1's cell and spans, so it always covers the property area.
        Grid.SetColumn(Me.Rectangle1, Grid.GetColumn(Me.ScrollView1))
        Grid.SetColumnSpan(Me.Rectangle1, Grid.GetColumnSpan(Me.ScrollView1))
        Grid.SetRow(Me.Rectangle1, Grid.GetRow(Me.ScrollView1))
        Grid.SetRowSpan(Me.Rectangle1, Grid.GetRowSpan(Me.ScrollView1))
    End Sub

#End Region


End Class
