Imports System.Windows.Controls

''' <summary>
''' Code-behind for the Logo markup; all content is defined in XAML.
''' </summary>
Public NotInheritable Class Logo
    Inherits UserControl

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
