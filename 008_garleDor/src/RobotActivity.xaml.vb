' Shows the validation errors of one robot object and keeps that display current. SetDataContext
' binds a robot, stops and replaces the refresh timer, and runs Update at once. A state change on
' the bound robot runs Update only while it is selected, going through the captured
' synchronization context when one exists. A performance-metric change on the root application
' restarts a one-second timer that fires once, notifies trade and gain changes for root or group
' robots, and runs Update. Dispose stops the timer and releases these references.
Imports System.Threading
Imports System.Windows

Public NotInheritable Class RobotActivity
    Implements IDisposable

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Set the data context which is used for data binding.
        DataContext = Nothing
        ' Only three errors are listed; the label in Update shows how many of the total are
        ' displayed.
        ErrorsView1.MaxErrorsToDisplay = 3

        _RootApp = MasterHolder.GetMaster.Applications.Robot

    End Sub


    Private WithEvents AutoUpdate As New Windows.Threading.DispatcherTimer
    Private WithEvents _RootApp As Core.RobotApplication
    Private WithEvents _Robot As Abstracts.RobotBase
    Private disposedValue As Boolean ' To detect redundant calls
    ''' <summary>
    ''' Captured on the constructing thread; when it is Nothing, state changes call Update directly.
    ''' </summary>
    Private ui As Object = SynchronizationContext.Current

    Private Sub ResetTimer()
        ' Assigning the WithEvents field attaches the Tick handler to the new timer.
        AutoUpdate = New Windows.Threading.DispatcherTimer
        AutoUpdate.Interval = TimeSpan.FromSeconds(1)
    End Sub
    Friend Sub SetDataContext(Robot As Abstracts.RobotBase)

        AutoUpdate.Stop()
        Me.DataContext = Robot
        _Robot = Me.DataContext


        ResetTimer()

        labelStatusV.Visibility = UIHelper.ToVisibilityCollasped(Robot.IsRobot)

        Update()

    End Sub

    Friend Sub Update()

        _Robot.Validate()

        'Errors Assignment
        PanelErrors.Visibility = If(DirectCast(_Robot, Abstracts.SuperBaseAbstract).Errors.HasErrors, Visibility.Visible, Visibility.Collapsed)
        ErrorsView1.SetErrors(DirectCast(_Robot, Abstracts.SuperBaseAbstract).Errors)
        ' Argument {1} is the displayed count and {0} the total, e.g. "Showing 3 of 7".
        Label1.Content = String.Format("Errors - Showing {1} of {0}", ErrorsView1.TotalErrors, ErrorsView1.TotalErrorsDisplayed)

    End Sub

    Protected Sub Dispose(Disposing As Boolean)
        If Not Me.disposedValue Then
            If Disposing Then
                _RootApp = Nothing
                AutoUpdate.Stop()
                AutoUpdate = Nothing
                DataContext = Nothing
                _Robot = Nothing
            End If
        End If
        ' Being set unconditionally, later calls find it true and do nothing.
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Private Sub ResetAndStartTimer()

        ' Dispose sets the timer to Nothing, so it is recreated here.
        If AutoUpdate Is Nothing Then ResetTimer

        AutoUpdate.Stop()
        ' Stop then Start restarts the interval, so rapid metric changes produce one tick a second
        ' after the last.
        AutoUpdate.Start()

    End Sub
    Private Sub Robot_OnObjectStateChanged(Robot As Abstracts.RobotBase) Handles _Robot.OnObjectStateChanged

        If ui Is Nothing Then
            If Robot.IsSelected Then Update()
        Else
            ' Send waits until the callback has run.
            ui.Send(New SendOrPostCallback(Sub(target As Abstracts.RobotBase)
                                               If target IsNot Nothing AndAlso target.IsSelected Then Update()
                                           End Sub), Robot)
        End If


    End Sub
    Private Sub AutoUpdate_Tick(sender As Object, e As EventArgs) Handles AutoUpdate.Tick
        If _Robot IsNot Nothing Then
            If _Robot.IsRoot OrElse _Robot.IsGroup Then
                _Robot.NotifyTradesChange()
                _Robot.NotifyGainChange()
            End If
            Update()
        End If
        ' Stopping after each tick makes the timer fire only once per restart.
        AutoUpdate.Stop()
    End Sub
    Private Sub _RootApp_OnPerformanceMetricChange() Handles _RootApp.OnPerformanceMetricChange
        ResetAndStartTimer()

    End Sub
End Class
