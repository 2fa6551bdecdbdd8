' Shows message boxes owned by the active window when the application has more than one window
' open, so the box appears over the window in use. With a single window, it calls the unowned
' MessageBox overloads. GetActiveWindow falls back to MainWindow when no window is active.
Imports System.Windows

Public NotInheritable Class MessagePlusBox
    Friend Shared Function GetActiveWindow() As Window
        For Each w As Window In Application.Current.Windows
            If w.IsActive Then Return w
        Next
        Return Application.Current.MainWindow
    End Function
    Friend Shared Function HasMulipleWindows() As Boolean
        Return Application.Current.Windows.Count > 1
    End Function
    Friend Shared Function Show(e As String) As Windows.MessageBoxResult
        If (HasMulipleWindows()) Then
            Dim w = GetActiveWindow()
            Dim r = MessageBox.Show(w, e)
            w = Nothing
            Return r
        Else
            Return MessageBox.Show(e)
        End If
    End Function
    Public Shared Function Show(e As String, caption As String, button As MessageBoxButton) As MessageBoxResult
        If (HasMulipleWindows()) Then
            Dim w = GetActiveWindow()
            Dim r = MessageBox.Show(w, e, caption, button)
            w = Nothing
            Return r
        Else
            Return MessageBox.Show(e, caption, button)
        End If
    End Function
End Class
