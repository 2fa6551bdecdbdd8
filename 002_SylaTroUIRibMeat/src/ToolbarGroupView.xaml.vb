' Keeps a tab control in step with a ToolbarGroup. Each Toolbar the group adds is turned into a
' tab by the toolbar itself, gets the stored tab style if one is set, and is appended. A removal
' drops the tab at the same index. Once the group loads its toolbars, the view binds to it. Tab
' selection changes are passed on together with the selected index.
Imports System.Windows
Imports System.Windows.Controls
Imports <xmlns:ns="http://schemas.microsoft.com/winfx/2006/xaml/presentation">

Public Class ToolbarGroupView
    Public Sub New()
        ' Assigning the WithEvents field hooks the group's add, remove and load handlers;
        ' assigning another group later moves those hooks to it.
        ToolbarGroup = New Abstracts.ToolbarGroup
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public WithEvents ToolbarGroup As Abstracts.ToolbarGroup

    Public Event OnSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs, ByVal SelectedIndex As Integer)

    Private Sub ToolbarGroup_OnAdd(ByVal t As SylaTro.UI.RibMeat.Abstracts.Toolbar) Handles ToolbarGroup.OnAdd
        Dim i As TabItem
        i = t.ToTab
        ' The style reaches only tabs added after TabItemStyle is set, because the setter does not
        ' restyle existing tabs.
        If _TabItemStyle IsNot Nothing Then
            i.Style = _TabItemStyle
        End If
        TabControl1.Items.Add(i)
        i = Nothing
    End Sub

    Private Sub Toolbar_OnLoadToolbar() Handles ToolbarGroup.OnLoadToolbar
        DataContext = ToolbarGroup
    End Sub

    Public ReadOnly Property TabControl As TabControl
        Get
            Return TabControl1
        End Get
    End Property

    Private Sub ToolbarGroup_OnRemove(ByVal index As Integer) Handles ToolbarGroup.OnRemove
        Try
            ' This relies on tab positions matching the group's indices; an out-of-range index is
            ' caught and ignored.
            TabControl1.Items.RemoveAt(index)
        Catch ex As Exception

        End Try
    End Sub

    Private _TabItemStyle As Style
    Public Property TabItemStyle() As Style
        Get
            Return _TabItemStyle
        End Get
        Set(ByVal value As Style)
            _TabItemStyle = value
        End Set
    End Property

    Public Property TabControlStyle() As Style
        Get
            Return TabControl1.Style
        End Get
        Set(ByVal value As Style)
            TabControl1.Style = value
        End Set
    End Property

    Private Sub TabControl1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles TabControl1.SelectionChanged
        ' Sender and args pass through unchanged; the index is read after the change and is -1
        ' when nothing is selected.
        RaiseEvent OnSelectionChanged(sender, e, TabControl1.SelectedIndex)
    End Sub

End Class
