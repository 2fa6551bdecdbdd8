Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

Namespace Resources

Partial Public Class FixedMenus
End Class
End Namespace
