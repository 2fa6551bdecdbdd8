' A toolbar item that adds nothing to ToolbarBase; it is the type ToolbarButtonGroup.Add accepts.
Imports SylaTro.UI.RibMeat.Abstracts

Namespace Abstracts
Public Class ToolbarButton
    Inherits ToolbarBase


End Class
End Namespace
