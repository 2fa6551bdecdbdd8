' Shows a pop-up alert panel for permission requests raised by the permissions application, and
' passes the user's answer back to it. Start attaches the permissions events. Requests marked as
' alert boxes are queued and expand the panel, while time-outs and remotely applied permissions
' remove the matching entry by its source ID. UpdateUI redraws from the list and display mode
' whenever either changes: the dialog shows the newest alert, and the title shows the count while
' the icon fades repeatedly.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports garleDor.ionTraderCP.Functions
Imports garleDor.Core
Imports garleDor.Interfaces

Public NotInheritable Class AlertSystemUI
    Implements IDisposable

    ''' <summary>
    ''' Assigning these WithEvents fields in Start attaches the Handles methods below, and setting
    ''' them to Nothing in Dispose detaches them again.
    ''' </summary>
    Private WithEvents Master As MasterApplication
    Private WithEvents _Permissions As PermissionsApplication

    ''' <summary>
    ''' Pending alerts in arrival order: the dialog shows the last one, and entries are matched by
    ''' AlertSourceID when removed.
    ''' </summary>
    Private _Alerts As New List(Of IAlert)
    Private _DisplayMode As EnumDisplayMode = EnumDisplayMode.Collasped

    Private _isDisposed As Boolean

#Region "Domain Types"

    Public Enum EnumDisplayMode
        Collasped
        Expanded
    End Enum

#End Region

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        gridAlerts.Margin = New Thickness(0, 100, 0, 0)
    End Sub

    ''' <summary>
    ''' Call this before alerts are expected, since the permission handlers are attached only once
    ''' _Permissions is set; setting DisplayMode also draws the initial state.
    ''' </summary>
    Public Sub Start(ByVal m As MasterApplication)
        Master = m
        _Permissions = m.Applications.Permissions
        DisplayMode = EnumDisplayMode.Collasped
    End Sub

    Public Property DisplayMode As EnumDisplayMode
        Get
            Return _DisplayMode
        End Get
        Set(value As EnumDisplayMode)
            _DisplayMode = value
            UpdateUI()
        End Set
    End Property

    Private _Transition As Animation.Storyboard = New Animation.Storyboard

    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not _isDisposed Then
            If disposing Then
                _Transition.Children.Clear()
                _Transition = Nothing

                Master = Nothing
                _Permissions = Nothing
            End If
        End If

        ' The flag is set even when disposing is False, so any later Dispose call does nothing.
        _isDisposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#Region "PermissionsApplication"

    Private Sub _Permissions_OnPermissionRequestTimeOut(ByVal type As String) Handles _Permissions.OnPermissionRequestTimeOut
        ' Work is queued onto the control's dispatcher before _Alerts or any element is touched.
        ' Only the first alert whose AlertSourceID equals type is removed, and nothing is redrawn
        ' when none matches.
        Me.Dispatcher.BeginInvoke(Sub()
                                      If type <> Nothing Then
                                          Dim alert = Me._Alerts.FirstOrDefault(Function(a) a.AlertSourceID = type)
                                          If alert IsNot Nothing Then
                                              Me._Alerts.Remove(alert)
                                              UpdateUI()
                                          End If
                                      End If
                                  End Sub)
    End Sub

    Private Sub _Permissions_OnRemotePermissionApplied(request As Security.PermissionRequest, policy As PermissionsApplication.EnumPermissionPolicy) Handles _Permissions.OnRemotePermissionApplied
        Me.Dispatcher.BeginInvoke(Sub()
                                      If request IsNot Nothing Then
                                          Dim alert = Me._Alerts.FirstOrDefault(Function(a) a.AlertSourceID = request.AlertSourceID)
                                          If alert IsNot Nothing Then
                                              Me._Alerts.Remove(alert)
                                              UpdateUI()
                                          End If
                                      End If
                                  End Sub)
    End Sub

    ''' <summary>
    ''' The result of CopyUsingBinary is stored rather than the request itself, and each alert-box
    ''' request forces the panel open even if the user collapsed it.
    ''' </summary>
    Private Sub _Permissions_OnRequest(request As Security.PermissionRequest) Handles _Permissions.OnRequest
        Me.Dispatcher.BeginInvoke(Sub()
                                      If request.IsAlertBoxType Then
                                          Me._Alerts.Add(request.CopyUsingBinary)
                                          Me.DisplayMode = EnumDisplayMode.Expanded
                                      End If
                                  End Sub)
    End Sub

#End Region

    ' the alert fades in and out so the user doesn't ignore it; when an alert
    ' comes in it is slightly more noticeable, especially for someone who
    ' may not be paying attention to the screen.
    Private Sub UpdateUI()
        ' Clearing first keeps repeated calls from adding another opacity animation to those left
        ' from earlier calls.
        _Transition.Children.Clear()

        If HasAlerts() Then
            gridRoot.Visibility = Windows.Visibility.Visible
            ToggleControlFade(AlertImage)

            AlertsTitle.Text = "Alerts : " & _Alerts.Count
        Else
            AlertImage.Opacity = 1
            gridRoot.Visibility = Windows.Visibility.Hidden
        End If

        ' This runs before the mode switch below because, with an empty list, it may collapse the
        ' panel and redraw on its own.
        UpdateAlert()

        Select Case DisplayMode
            Case EnumDisplayMode.Collasped
                gridAlerts.Visibility = Windows.Visibility.Collapsed
                ImageExpand.Visibility = Windows.Visibility.Visible
            Case EnumDisplayMode.Expanded
                gridAlerts.Visibility = Windows.Visibility.Visible
                ImageExpand.Visibility = Windows.Visibility.Hidden
        End Select
    End Sub

    Friend Enum TransitionSpeed
        Instant = 0
        [Fast] = 100
        Normal = 200
        Slow = 500
        Slower = 1000
    End Enum

    ''' <summary>
    ''' The enum value is used as milliseconds, so the default Slower gives a one-second fade from
    ''' 1.5 to 0 that restarts forever. The element needs a Name, because the animation is targeted
    ''' by name and resolved from c when the storyboard begins.
    ''' </summary>
    Friend Sub ToggleControlFade(ByVal c As FrameworkElement, Optional ByVal speed As TransitionSpeed = TransitionSpeed.Slower)
        Dim fade As Duration = New Duration(New TimeSpan(0, 0, 0, 0, speed))

        Dim da As New DoubleAnimation
        With da
            .From = 1.5
            .[To] = 0
            .Duration = fade
            .RepeatBehavior = Animation.RepeatBehavior.Forever
        End With

        Storyboard.SetTargetName(da, c.Name)
        Storyboard.SetTargetProperty(da, New PropertyPath("Opacity", 0))
        _Transition.Children.Add(da)

        _Transition.Begin(c)
    End Sub

    Private Sub btnHideAlerts_Click(sender As Object, e As RoutedEventArgs) Handles btnHideAlerts.Click
        DisplayMode = EnumDisplayMode.Collasped
    End Sub

    Private Function HasAlerts() As Boolean
        Return _Alerts.Any
    End Function

    ''' <summary>
    ''' With no alerts left and the panel expanded, this sets the field rather than the property and
    ''' then calls UpdateUI once. That nested call reaches here with the mode already collapsed, so
    ''' it does not recurse again.
    ''' </summary>
    Private Sub UpdateAlert()
        If HasAlerts() Then
            Dim alert = _Alerts.Last

            If alert IsNot Nothing AndAlso TypeOf alert Is Security.PermissionRequest Then
                Dim p = DirectCast(alert, Security.PermissionRequest)

                Me.AlertSystemDialog1.Message.Text = p.AlertTitle
                Me.AlertSystemDialog1.MessageID = p.AlertSourceID
            End If
        Else
            If _DisplayMode <> EnumDisplayMode.Collasped Then
                _DisplayMode = EnumDisplayMode.Collasped
                UpdateUI()
            End If
        End If

    End Sub

    ''' <summary>
    ''' The answered alert is found by the dialog's MessageID, taking the last match if several
    ''' share it, and is removed whatever its origin; UpdateAlert then shows the next newest alert
    ''' or collapses an emptied panel.
    ''' </summary>
    Private Sub AlertSystemDialog1_OnResult(result As Boolean) Handles AlertSystemDialog1.OnResult
        If HasAlerts() Then
            Dim id = Me.AlertSystemDialog1.MessageID
            Dim alert = _Alerts.Where(Function(o) o.AlertSourceID = id).LastOrDefault
            If alert IsNot Nothing AndAlso TypeOf alert Is Security.PermissionRequest Then
                ' Order and remote requests get a grant or deny reply; other origins are dropped
                ' without one.
                Select Case DirectCast(alert, Security.PermissionRequest).Origin
                    Case Security.PermissionRequest.EnumOrigin.Trading_Order, Security.PermissionRequest.EnumOrigin.Remote
                        Master.Applications.Permissions.GrantDeny(alert, result)
                    Case Else
                        ' dont do anything, strategy-specific required dialog
                End Select
            End If

            If alert IsNot Nothing Then Me._Alerts.Remove(alert)
        End If

        UpdateAlert()

    End Sub

    Private Sub ImageExpand_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles ImageExpand.MouseDown
        DisplayMode = EnumDisplayMode.Expanded
    End Sub
End Class
