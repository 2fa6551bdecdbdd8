' User control that carries a settable reference to a Toolbar object.
Imports System.Windows.Controls
Namespace Abstracts
    Public Class ToolbarItem
        Inherits UserControl

        Public Property ToolBar As Toolbar

    End Class
End Namespace
