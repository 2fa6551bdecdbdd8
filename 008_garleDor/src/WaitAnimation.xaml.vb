' Code-behind for a user control whose constructor only loads its content from the XAML markup.
Imports System.Windows.Controls
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Animation
Imports GS.Extension

Partial Public NotInheritable Class WaitAnimation
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
