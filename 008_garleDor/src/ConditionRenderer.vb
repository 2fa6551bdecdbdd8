Imports garleDor.Abstracts
Imports garleDor.Interfaces

''' <summary>
''' A node of ConditionForm_Advanced's tree: it shows one MarketCondition and holds a node for each
''' of the condition's children. What the node does to the tree (add, paste, remove) it does to
''' the conditions as well, so the tree and the condition tree stay the same shape.
''' </summary>
Public NotInheritable Class ConditionRenderer
    Inherits TreeViewItem

    Private WithEvents _Condition As MarketCondition

    ''' <summary>
    ''' Builds the node and the nodes of c's children. With a parent node, the new node is placed
    ''' under it at the position c holds among the parent condition's children.
    ''' </summary>
    Public Sub New(ByVal c As MarketCondition, ByVal ParentNode As ConditionRenderer)
        Me._Condition = c
        Me.IsExpanded = True
        Render()
        For Each child In c.Items.ToList
            Dim r As New ConditionRenderer(child, Me)
        Next
        If ParentNode IsNot Nothing Then
            Dim i = ParentNode.Condition.Items.IndexOf(c)
            If i < 0 OrElse i > ParentNode.Items.Count Then ParentNode.Items.Add(Me) Else ParentNode.Items.Insert(i, Me)
        End If
    End Sub

    Public ReadOnly Property Condition As MarketCondition
        Get
            Return Me._Condition
        End Get
    End Property

    ''' <summary>The title, else the condition type; a disabled condition is greyed.</summary>
    Private Sub Render()
        Dim t As String = Me._Condition.Title
        If t = Nothing AndAlso Me._Condition.Addin IsNot Nothing Then t = Me._Condition.Addin.Title
        If t = Nothing Then t = Me._Condition.ConditionType.ToString.Replace("_", " ")
        Me.Header = New TextBlock With {.Text = t, .Opacity = If(Me._Condition.IsEnabled, 1.0, 0.5)}
    End Sub

    Private Sub _Condition_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _Condition.PropertyChanged
        Render()
    End Sub

#Region "Add"

    Public Sub Add()
        AddNew(New MarketCondition With {.Title = "New Condition"})
    End Sub

    Public Sub AddNew(ByVal t As MarketCondition.EnumConditionTypes)
        AddNew(New MarketCondition With {.ConditionType = t, .Title = t.ToString.Replace("_", " ")})
    End Sub

    Public Sub AddNew(ByVal c As MarketCondition)
        Import(c)
    End Sub

    ''' <summary>Places c (with its children) as the last child of this node.</summary>
    Public Sub Import(ByVal c As MarketCondition)
        Me._Condition.Add(c)
        Dim r As New ConditionRenderer(c, Me)
        Me.IsExpanded = True
    End Sub

    ''' <summary>
    ''' Puts a new condition of type t in this node's place under its parent and moves this node
    ''' under the new one. A node without a parent node (a top node) gets no new parent.
    ''' </summary>
    Public Sub AddAsParent(Optional ByVal t As MarketCondition.EnumConditionTypes = MarketCondition.EnumConditionTypes.All_Children)
        Dim p = TryCast(Me.Parent, ConditionRenderer)
        If p Is Nothing Then Exit Sub
        Dim i = p.Condition.Items.IndexOf(Me._Condition)
        Dim n As New MarketCondition With {.ConditionType = t, .Title = t.ToString.Replace("_", " ")}
        p.Condition.Items.Remove(Me._Condition)
        p.Items.Remove(Me)
        p.Condition.Add(n)
        p.Condition.Items.Move(p.Condition.Items.Count - 1, i)
        n.Add(Me._Condition)
        Dim nr As New ConditionRenderer(n, Nothing)
        nr.Items.Add(Me)
        p.Items.Insert(i, nr)
    End Sub

    ''' <summary>A strategy link takes its children from its file, so nothing is added under it by hand.</summary>
    Public Function CanAdd() As Boolean
        Return Me._Condition.ConditionType <> MarketCondition.EnumConditionTypes.StrategyLink
    End Function

    Public Function CanAddFolder() As Boolean
        Return CanAdd()
    End Function

#End Region

#Region "Remove"

    Public Function CanDelete() As Boolean
        Return Me._Condition.CanDelete
    End Function

    ''' <summary>Drops, at every depth below this node, the nodes whose condition is marked for removal, with their conditions.</summary>
    Public Sub RemoveAllMarkedForRemoval()
        For Each r In Me.Items.OfType(Of ConditionRenderer).ToList
            If r.Condition.MarkedForRemoval Then
                Me.Items.Remove(r)
                Me._Condition.Items.Remove(r.Condition)
            Else
                r.RemoveAllMarkedForRemoval()
            End If
        Next
    End Sub

    Public Sub Clear()
        Me._Condition.Clear()
        Me.Items.Clear()
    End Sub

#End Region

#Region "Clipboard"

    Public Function CanCopyToClipBoard() As Boolean
        Return Not Me._Condition.IsRootSystemType
    End Function

    Public Function CanCutToClipBoard() As Boolean
        Return CanCopyToClipBoard() AndAlso CanDelete()
    End Function

    Public Function CanPasteFromClipBoard() As Boolean
        Return CanAdd() AndAlso Helpers.ClipboardHelper.CanPaste(Me._Condition.GetXElementName)
    End Function

    Public Sub CopyToClipBoard()
        Helpers.ClipboardHelper.SetText(Me._Condition)
    End Sub

    ''' <summary>
    ''' Adds the condition on the clipboard under this node with new ids. The form, when given,
    ''' hears each id change so that the mappings of its boxes follow the pasted conditions.
    ''' </summary>
    Public Sub PasteFromClipBoard(Optional ByVal Form As IHandleGUIDReissueEvents = Nothing)
        Dim t = Helpers.ClipboardHelper.GetText(Me._Condition.GetXElementName)
        If t = Nothing Then Exit Sub
        Dim c As New MarketCondition(XElement.Parse(t))
        If Form IsNot Nothing Then Form.Initialize()
        ReIssueGUIDs(c, Form)
        If Form IsNot Nothing Then Form.Complete()
        Import(c)
    End Sub

    Private Shared Sub ReIssueGUIDs(ByVal c As MarketCondition, ByVal Form As IHandleGUIDReissueEvents)
        Dim old = c.ItemGUID
        c.ReIssueGUID()
        If Form IsNot Nothing Then Form.HandleGUIDReissue(old, c.ItemGUID)
        For Each child In c.Items
            ReIssueGUIDs(child, Form)
        Next
    End Sub

#End Region

End Class
