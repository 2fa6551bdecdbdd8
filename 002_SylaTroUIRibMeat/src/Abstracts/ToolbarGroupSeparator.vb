' A stateless toolbar item whose content is a new ToolbarGroupSeparatorView made for each
' instance.
Imports SylaTro.UI.RibMeat.Abstracts

Namespace Abstracts
Public Class ToolbarGroupSeparator
    Inherits ToolbarItem


    Sub New()
        Content = New ToolbarGroupSeparatorView
    End Sub
End Class
End Namespace
