' A dialog that shows a pre-trade disclosure in a web browser, taking the inline HTML when it is
' given and otherwise navigating to its URL. It returns the dialog result, which Button_Click sets
' to True and Button_Click_1 sets to False.
Partial Public NotInheritable Class PreTradeDisclosureDialog
    Public Sub New()
        InitializeComponent()
    End Sub
    Private Sub Button_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        DialogResult = True
        Close()
    End Sub
    Private Sub Button_Click_1(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub
    Public Overloads Function ShowDialog(ByVal e As Provider.PreTradeDisclosureInfo) As Boolean
        If e.HTML = Nothing Then
            webbrowser.Navigate(e.Url)
        Else
            webbrowser.NavigateToString(e.HTML)
        End If
        Return MyBase.ShowDialog().Value
    End Function
End Class
