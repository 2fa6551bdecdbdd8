Imports System.Windows.Controls
Imports <xmlns:ns="http://schemas.microsoft.com/winfx/2006/xaml/presentation">

''' <summary>
''' A stateless separator view; only designer initialisation runs.
''' </summary>
Public Class ToolbarGroupSeparatorView

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
