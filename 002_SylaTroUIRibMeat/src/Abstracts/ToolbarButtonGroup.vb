' A titled toolbar item that holds its own buttons and shows itself through a
' ToolbarButtonGroupView built when the group is constructed.
Imports System.Collections.ObjectModel
Imports SylaTro.UI.RibMeat.Abstracts

Namespace Abstracts
Public Class ToolbarButtonGroup
    Inherits ToolbarItem


    Dim _Items As ObservableCollection(Of ToolbarItem)
    Public ReadOnly Property Items As ObservableCollection(Of ToolbarItem)
        Get
            If _Items Is Nothing Then
                _Items = New ObservableCollection(Of ToolbarItem)
            End If

            Return _Items
        End Get

    End Property
    Property Title As String


    ''' <summary>
    ''' Sets the button's back reference to this group before appending it, then returns the same
    ''' button.
    ''' </summary>
    Public Function Add(t As ToolbarButton) As ToolbarButton
        t.ToolbarGroup = Me
        Items.Add(t)

        Return t
    End Function
    Sub New(t As String)
        Title = t
        ' Content is assigned only here, so each group gets one view, built after Title is set.
        Content = New ToolbarButtonGroupView(Me)
    End Sub
End Class
End Namespace
