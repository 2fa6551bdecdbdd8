Imports System.Windows.Controls

Partial Public NotInheritable Class FeedItemDetail
    Inherits UserControl

    ''' <summary>
    ''' The summary text and title link come entirely from the XAML.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
