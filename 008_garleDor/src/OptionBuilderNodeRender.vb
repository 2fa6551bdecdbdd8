Imports garleDor.Abstracts

''' <summary>
''' A node of Options_Builder_Form's tree: it shows one item of an option strategy (the strategy,
''' a leg container, a leg or a leg rule) and holds a node for each of its children. The item
''' decides what it takes as children (OptionConfigurationBase.CanAdd); what the node adds, pastes
''' or removes it does to the items as well.
''' </summary>
Public NotInheritable Class OptionBuilderNodeRender
    Inherits TreeViewItem

    Private ReadOnly _Condition As OptionConfigurationBase

    ''' <summary>
    ''' Builds the node and the nodes of c's children. With a parent node, the new node is placed
    ''' under it at the position c holds among the parent item's children.
    ''' </summary>
    Public Sub New(ByVal c As OptionConfigurationBase, ByVal ParentNode As OptionBuilderNodeRender)
        Me._Condition = c
        Me.IsExpanded = True
        For Each child In c.Items.ToList
            Dim r As New OptionBuilderNodeRender(child, Me)
        Next
        If ParentNode IsNot Nothing Then
            Dim i = ParentNode.Condition.Items.IndexOf(c)
            If i < 0 OrElse i > ParentNode.Items.Count Then ParentNode.Items.Add(Me) Else ParentNode.Items.Insert(i, Me)
        End If
        Render()
    End Sub

    Public ReadOnly Property Condition As OptionConfigurationBase
        Get
            Return Me._Condition
        End Get
    End Property

    ''' <summary>The item's title; an item with errors is shown in red with its errors as tool tip.</summary>
    Private Sub Render()
        Dim valid = Me._Condition.IsValid()
        Me.Header = New TextBlock With {.Text = Me._Condition.GetAutoTitleOrTitle(),
                                        .Foreground = If(valid, Brushes.White, Brushes.Red),
                                        .ToolTip = If(valid, Nothing, String.Join(vbCrLf, Me._Condition.Errors.Select(Function(x) x.ToString)))}
    End Sub

    ''' <summary>Renders this node and every node below it again.</summary>
    Public Sub RenderAll()
        Render()
        For Each r In Me.Items.OfType(Of OptionBuilderNodeRender)()
            r.RenderAll()
        Next
    End Sub

#Region "Add"

    ''' <summary>
    ''' The item New adds: an option leg under the strategy, a rule of the leg's kind under a leg,
    ''' a leg of the container's kind under a container; a rule takes no children.
    ''' </summary>
    Private Function NewChild() As OptionConfigurationBase
        Select Case Me._Condition.ConditionGroup
            Case OptionConfigurationBase.EnumOptionConfigurationType.enum_OptionConfiguration
                Return New OptionConfigurationLegOption
            Case OptionConfigurationBase.EnumOptionConfigurationType.enum_OptionConfiguration_Option_Leg
                Return New OptionConfigurationLegOptionRule
            Case OptionConfigurationBase.EnumOptionConfigurationType.enum_OptionConfiguration_Stock_Leg
                Return New OptionConfigurationLegStockRule
            Case OptionConfigurationBase.EnumOptionConfigurationType.enum_OptionConfiguration_Leg_Container
                Select Case CType(Me._Condition, OptionConfigurationLegContainer).Contains
                    Case OptionConfigurationBase.EnumOptionConfigurationType.enum_OptionConfiguration_Stock_Leg
                        Return New OptionConfigurationLegStock
                    Case Else
                        Return New OptionConfigurationLegOption
                End Select
        End Select
        Return Nothing
    End Function

    Public Function CanAdd() As Boolean
        Dim c = NewChild()
        Return c IsNot Nothing AndAlso Me._Condition.CanAdd(c)
    End Function

    Public Sub Add()
        If CanAdd() Then Import(NewChild())
    End Sub

    ''' <summary>Places c (with its children) under this node where the item puts it; an item the parent does not take is dropped.</summary>
    Public Sub Import(ByVal c As OptionConfigurationBase)
        Me._Condition.Add(c)
        If Not Me._Condition.Items.Contains(c) Then Exit Sub
        Dim r As New OptionBuilderNodeRender(c, Me)
        Me.IsExpanded = True
    End Sub

#End Region

#Region "Remove"

    ''' <summary>Every item can be removed; removing the strategy itself empties the form.</summary>
    Public Function CanDelete() As Boolean
        Return True
    End Function

    ''' <summary>Drops, at every depth below this node, the nodes whose item is marked for removal, with their items.</summary>
    Public Sub RemoveAllMarkedForRemoval()
        For Each r In Me.Items.OfType(Of OptionBuilderNodeRender).ToList
            If r.Condition.MarkedForRemoval Then
                Me.Items.Remove(r)
                Me._Condition.Items.Remove(r.Condition)
            Else
                r.RemoveAllMarkedForRemoval()
            End If
        Next
    End Sub

#End Region

#Region "Clipboard"

    ''' <summary>The strategy itself goes under nothing, so only the items below it are copied.</summary>
    Public Function CanCopyToClipBoard() As Boolean
        Return Me._Condition.ConditionGroup <> OptionConfigurationBase.EnumOptionConfigurationType.enum_OptionConfiguration
    End Function

    Public Function CanCutToClipBoard() As Boolean
        Return CanCopyToClipBoard() AndAlso CanDelete()
    End Function

    ''' <summary>Whether the clipboard holds an item that this node takes as a child.</summary>
    Public Function CanPasteFromClipBoard() As Boolean
        Dim c = GetClipboardItem()
        Return c IsNot Nothing AndAlso Me._Condition.CanAdd(c)
    End Function

    Public Sub CopyToClipBoard()
        Helpers.ClipboardHelper.SetText(Me._Condition)
    End Sub

    Public Sub PasteFromClipBoard()
        Dim c = GetClipboardItem()
        If c Is Nothing OrElse Not Me._Condition.CanAdd(c) Then Exit Sub
        c.ReIssueGUID()
        Import(c)
    End Sub

    ''' <summary>The item on the clipboard, rebuilt from its saved form (its element names its type), or Nothing.</summary>
    Private Shared Function GetClipboardItem() As OptionConfigurationBase
        Try
            Dim i = Helpers.ClipboardHelper.GetClipboardItem()
            If i.Format = Nothing OrElse i.Data = Nothing Then Return Nothing
            Return TryCast(SuperSubBaseAbstract.CreateObjectInstance(XElement.Parse(i.Data)), OptionConfigurationBase)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

End Class
