' Stand-in for the Extended WPF Toolkit's MessageBox (not served): hands on to WPF's own message box.
Public NotInheritable Class MessageBox
    Private Sub New()
    End Sub

    Public Shared Function Show(messageText As String) As MessageBoxResult
        Return System.Windows.MessageBox.Show(messageText)
    End Function

    Public Shared Function Show(messageText As String, caption As String, button As MessageBoxButton) As MessageBoxResult
        Return System.Windows.MessageBox.Show(messageText, caption, button)
    End Function
End Class
