Imports System.Windows.Controls
Imports SylaTro.UI.RibMeat.Abstracts

Namespace Abstracts
Public Class ToolbarBase
    Inherits ToolbarItem


    Public Property Title As String

    ''' <summary>
    ''' Set by ToolbarButtonGroup.Add; Nothing until the button is added to a group.
    ''' </summary>
    Public Property ToolbarGroup As ToolbarButtonGroup


End Class
End Namespace
