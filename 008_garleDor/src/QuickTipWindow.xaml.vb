' A window that hosts a WebBrowser with back and forward buttons. A Show overload first navigates
' the browser, then shows the window if it is hidden, restores it if minimized and brings it to
' the front. Exceptions from navigation, history moves and showing are caught and discarded, so a
' failure leaves the window as it was.
Imports System.Runtime.InteropServices
Imports System.Windows.Interop
Imports System.Windows
Partial Public NotInheritable Class QuickTipWindow


 
    'Destination: workaround for SecurityException in
    'WebBrowser.get_Source as reported on MSDN Forums.
    Sub New() 
        Me.InitializeComponent()
    End Sub

    Private Property Sources As Uri
        Get
            ' Reads the page the browser currently shows.
            Return Webbrower1.Source
        End Get
        Set(value As Uri)
            Try
                Webbrower1.Navigate(value)


            Catch ex As Exception
            End Try

        End Set

    End Property

    Private Sub btnBack_Click(sender As Object, e As RoutedEventArgs) Handles btnBack.Click
        Try
            ' Any exception is discarded, so a press with no page to go back to changes nothing.
            Webbrower1.GoBack()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnForward_Click(sender As Object, e As RoutedEventArgs) Handles btnForward.Click
        Try
            Webbrower1.GoForward()
        Catch ex As Exception
        End Try
    End Sub


    Public Overloads Sub Show(ByVal e As Uri)
        ' Navigation starts before the window is shown, so the page can begin loading while it
        ' appears.
        Sources = e
        If Me.IsVisible = False Then
            Try
                MyBase.Show()
            Catch ex As Exception
            End Try
        End If

        ' A minimized window is restored first, so the Activate call that follows can bring it
        ' forward.
        If Me.WindowState = WindowState.Minimized Then
            Me.WindowState = WindowState.Normal
        End If
        Me.Activate()
        Me.Topmost = True  ' important
        Me.Focus()         ' important
    End Sub

    Public Overloads Sub Show(ByVal Url As String)
        ' In Visual Basic this comparison is true for both Nothing and an empty string, and either
        ' one returns without navigating.
        If Url = vbNullString Then Exit Sub
        Me.Show(New Uri(Url))
    End Sub

End Class
