Imports System.Windows.Controls
Imports <xmlns:ns="http://schemas.microsoft.com/winfx/2006/xaml/presentation">

Public Class ToolbarButtonGroupView

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' The group becomes the data context, so markup bindings resolve against it.
    ''' </summary>
    Public Sub New(ByVal t As Abstracts.ToolbarButtonGroup)
        InitializeComponent()
        DataContext = t
    End Sub
End Class
