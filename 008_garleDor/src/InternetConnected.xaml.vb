' Shows the machine's network availability as a green or red light with a matching tooltip, and
' keeps it current. The check runs once when the control loads and again each time the network
' reports an availability change. Each check also sends an activity alert, writes a log event and
' raises OnInternetRunning or OnInternetStopped for listeners.
Imports System.Windows.Media

Public NotInheritable Class InternetConnected
    Public Event OnInternetStopped()
    Public Event OnInternetRunning()

    ''' <summary>
    ''' Replaced in the constructor by My.Computer.Network, so the WithEvents handler below receives
    ''' its availability changes.
    ''' </summary>
    Private WithEvents Network As New Microsoft.VisualBasic.Devices.Network

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Network = My.Computer.Network
    End Sub

    Private Sub RefreshConnectionStatus()
        If My.Computer.Network.IsAvailable Then
            InternetConnectedImage.Source = New ImageSourceConverter().ConvertFromString(String.Format("pack://application:,,,/Resources/Graphics/{0}", "greenlight_16.png"))
            InternetConnectedToolTip.Content = "Internet Connected!"
            GetMaster.Applications.Messaging.AlertActivity(garleDor.Abstracts.ActivityEvent.EnumActivityEventType.EMResourceAvailable)
            RaiseEvent OnInternetRunning()
        Else
            InternetConnectedImage.Source = New ImageSourceConverter().ConvertFromString(String.Format("pack://application:,,,/Resources/Graphics/{0}", "redlight_16.png"))
            InternetConnectedToolTip.Content = "Internet Disconnected!"
            GetMaster.Applications.Messaging.AlertActivity(garleDor.Abstracts.ActivityEvent.EnumActivityEventType.EMResourceUnavailable)
            RaiseEvent OnInternetStopped()
        End If
        ' The log text is read back from the tooltip just set, so the last argument becomes
        ' "Internet Connected" or "Internet Disconnected" once the "!" is stripped.
        GetMaster.Applications.Monitor.LogEvent(New garleDor.Abstracts.LogEvent("Internet Connection", CStr(InternetConnectedToolTip.Content), "Internet Connection", "UI", garleDor.Abstracts.BaseMonitoring.EnumRecordStyle.EMRegular, InternetConnectedToolTip.Content.ToString.Replace("!", "")))
    End Sub

    Private Sub Network_NetworkAvailabilityChanged(sender As Object, e As Devices.NetworkAvailableEventArgs) Handles Network.NetworkAvailabilityChanged

        RefreshConnectionStatus()
    End Sub

    Private Sub InternetConnected_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles MyBase.Loaded

        RefreshConnectionStatus()
    End Sub

End Class
