' Models a titled toolbar as an ordered list of items that can be turned into a WPF TabItem, plus
' a group that keeps a private list of toolbars. Every typed Add overload goes through AddAll and
' returns the same instance it was given. ToTab wraps a ToolBarView of this toolbar in a tab whose
' header is the title and whose Tag points back to this toolbar. ToolbarGroup exposes no list, so
' listeners can follow changes only through its OnAdd and OnRemove events.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports SylaTro.UI.RibMeat.Abstracts

Namespace Abstracts
<Bindable(True)>
Public Class Toolbar
    Property Title As String = "Untitled"
    Property ID As String
    Dim _Items As ObservableCollection(Of ToolbarItem)
    <Bindable(True)>
    Public ReadOnly Property Items As ObservableCollection(Of ToolbarItem)
        Get
            ' The list is created on first read, so Items never returns Nothing even though the
            ' field starts unset.
            If _Items Is Nothing Then _Items = New ObservableCollection(Of ToolbarItem)
            Return _Items
        End Get
    End Property
    Public Function ToTab() As TabItem

        Dim Tab As New TabItem
        Tab.Header = Title
        Tab.Content = New ToolBarView(Me)
        Tab.Tag = Me

        Return Tab

    End Function
    Sub New(TheTitle As String)
        Title = TheTitle
    End Sub

    ''' <summary>
    ''' Every Add overload uses this, so each item gets a uniform 4-unit margin and a back reference
    ''' to this toolbar before it joins Items.
    ''' </summary>
    Private Sub AddAll(e As ToolbarItem)
        e.Margin = New Thickness(4)
        e.ToolBar = Me
        Items.Add(e)
    End Sub
    Public Function Add(e As ToolbarGroupSeparator) As ToolbarGroupSeparator

        AddAll(e)

        Return e
    End Function

    Public Function Add(e As ToolbarButtonGroup) As ToolbarButtonGroup

        AddAll(e)

        Return e
    End Function
    Public Function Add(e As ToolbarDocumentButtonGroup) As ToolbarDocumentButtonGroup

        AddAll(e)

        Return e
    End Function

End Class

Public Class ToolbarGroup
    Dim _Toolbars As ObservableCollection(Of Toolbar)
    Private ReadOnly Property Items As ObservableCollection(Of Toolbar)
        Get
            If _Toolbars Is Nothing Then
                _Toolbars = New ObservableCollection(Of Toolbar)
            End If

            Return _Toolbars
        End Get

    End Property
    Public Event OnLoadToolbar()
    ''' <summary>
    ''' Only raises OnLoadToolbar; the loading itself is done by whoever handles the event.
    ''' </summary>
    Public Sub LoadToolbar()
        RaiseEvent OnLoadToolbar()
    End Sub

    Public Event OnRemove(ByVal index As Integer)
    Public Sub Remove(t As Toolbar)
        If Items.Contains(t) Then
            Dim i As Integer = Items.IndexOf(t)
            ' Raised before the removal, so the index handlers receive is still t's position in
            ' the list; if t is absent, nothing is raised.
            RaiseEvent OnRemove(Items.IndexOf(t))
            Items.Remove(t)
        End If
    End Sub

    Public Event OnAdd(ByVal t As Toolbar)
    Public Function Add(t As Toolbar) As Toolbar
        Items.Add(t)

        ' Fires after the add, so handlers see t already at the end of the list.
        RaiseEvent OnAdd(t)

        Return t
    End Function

End Class

End Namespace
