' Shows the help manual in an embedded WebBrowser. It asks the UI application to navigate its
' internal browser and displays each resulting navigation event here.
Imports System.Windows.Markup
Imports Core = garleDor.Core

Partial Public NotInheritable Class HelpWindow
    Inherits UserControl


    Private WithEvents _master As Core.MasterApplication
    Private WithEvents _UI As Core.UIApplication
    Private ReadOnly Property Master As Core.MasterApplication
        Get
            Return _master
        End Get
    End Property
    Public Sub New(ByVal m As Core.MasterApplication)
        InitializeComponent()
        ' _UI is assigned before the navigation request, so the OnNavigateURLBrowser handler is
        ' already attached.
        _master = m : _UI = m.Applications.UI


        Dim Navigateurl As String = "http://www.support.example/DataWarehouse/Help/Application/HelpManual.aspx"
        _master.Applications.UI.NavigateInternalBrowser(New Uri(Navigateurl))

    End Sub

    ''' <summary>
    ''' Every internal-browser navigation raised on this UIApplication while this window is loaded is shown in this window.
    ''' </summary>
    Private Sub OnNavigateURLBrowser(ByVal url As System.uri) Handles _UI.OnNavigateURLBrowser
        Me.WebBrowser1.Navigate(url)
    End Sub

    Private Sub HelpWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Reassigning _UI on each Loaded reattaches the handler that Unloaded dropped.
        _UI = _master.Applications.UI
    End Sub

    Private Sub HelpWindow_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        _UI = Nothing
    End Sub
End Class
