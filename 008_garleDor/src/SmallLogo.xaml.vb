Imports System.Windows.Controls

''' <summary>
''' Code-behind for SmallLogo; it holds no logic beyond loading its XAML.
''' </summary>
Public NotInheritable Class SmallLogo
    Inherits UserControl

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
