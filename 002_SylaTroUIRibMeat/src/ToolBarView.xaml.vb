Imports System.Windows.Controls
Imports <xmlns:ns="http://schemas.microsoft.com/winfx/2006/xaml/presentation">

Public Class ToolBarView

    Dim Toolbar As Abstracts.Toolbar


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Binding to t lets markup bindings without an explicit source read from the toolbar.
    ''' </summary>
    Public Sub New(ByVal t As Abstracts.Toolbar)
        ' This call is required by the designer.
        InitializeComponent()
        Toolbar = t
        DataContext = t
    End Sub
End Class
