' Connects a WPF command bar to a BackTestApplication. Button clicks call the application's run,
' stop, reset, save, save-as, delete and clean operations, and the application's events come back
' to refresh the bar. BacktestApp must be set by the host before InitializeFormData or any click,
' because every handler dereferences it. The run, stop, reset and load events all go through
' UpdateGUIStatus, which moves the work onto the UI thread. Creating a new backtest instead
' rebinds DataContext to the application's current backtest.
Imports System.Windows
Imports garleDor.Core
Imports garleDor.Abstracts
Partial Public NotInheritable Class BT_CommandBar
    Implements IDisposable


    ''' <summary>
    ''' Declared WithEvents so the Handles clauses attach to whichever application instance is
    ''' assigned; setting it to Nothing detaches them again.
    ''' </summary>
    Friend WithEvents BacktestApp As garleDor.Core.BackTestApplication
    ''' <summary>
    ''' Guards Dispose(Boolean) so the release steps run only once.
    ''' </summary>
    Private _isDisposing As Boolean

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()


        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub


    ''' <summary>
    ''' Rerun whenever a different backtest becomes current, as OnNewBacktestCreated does, so the
    ''' bindings follow the new object.
    ''' </summary>
    Public Sub InitializeFormData()
        Me.DataContext = BacktestApp.CurrentBackTest
    End Sub

    ''' <summary>
    ''' One button toggles: a click stops a running test, otherwise it starts or resumes one.
    ''' UpdateGUIStatus sets the caption to show which action applies.
    ''' </summary>
    Private Sub ButtonRun_Click(sender As Object, e As RoutedEventArgs) Handles ButtonRun.Click
        If BacktestApp.IsRunning Then
            BacktestApp.StopTest()
        Else
            BacktestApp.RunTest()
        End If
    End Sub
    Private Sub OnNewBacktestCreated() Handles BacktestApp.OnCreateNewBackTest
        InitializeFormData()
    End Sub

    Private Sub OnLoadNewBackTest() Handles BacktestApp.OnInitializeCurrentBackTest
        UpdateGUIStatus()
    End Sub

    Private Sub onRunTestEvent() Handles BacktestApp.OnRunTest
        UpdateGUIStatus()

    End Sub

    ''' <summary>
    ''' Queued through Dispatcher.BeginInvoke because the application's events may not arrive on the
    ''' UI thread. State is read when the delegate runs, not when it is queued. For example,
    ''' IsRunning False with IsANewRun False gives "Continue Backtest!".
    ''' </summary>
    Private Sub UpdateGUIStatus()
        Try
            Dispatcher.BeginInvoke(Sub()
                                       If BacktestApp.IsRunning Then
                                           ButtonRun.Content = "Stop Backtest!"
                                       Else
                                           If BacktestApp.CurrentBackTest.IsANewRun Then
                                               ButtonRun.Content = "Run Backtest!"
                                           Else
                                               ButtonRun.Content = "Continue Backtest!"
                                           End If
                                       End If
                                       ' The five editing buttons are disabled for as long as a
                                       ' test runs and are enabled again once it stops or resets.
                                       ButtonReset.IsEnabled = Not BacktestApp.IsRunning
                                       ButtonSave.IsEnabled = Not BacktestApp.IsRunning
                                       ButtonSaveAs.IsEnabled = Not BacktestApp.IsRunning
                                       ButtonDelete.IsEnabled = Not BacktestApp.IsRunning
                                       ButtonClean.IsEnabled = Not BacktestApp.IsRunning
                                   End Sub)
        Catch

        End Try


    End Sub

    Private Sub onStopTestEvent() Handles BacktestApp.OnStopTest
        UpdateGUIStatus()
    End Sub

    Private Sub ButtonReset_Click(sender As Object, e As RoutedEventArgs) Handles ButtonReset.Click
        BacktestApp.Reset()
    End Sub

    Private Sub onResetEvent() Handles BacktestApp.OnReset
        UpdateGUIStatus()
    End Sub

    Private Sub ButtonSave_Click(sender As Object, e As RoutedEventArgs) Handles ButtonSave.Click
        BacktestApp.SaveBackTest()
    End Sub

    Private Sub ButtonDelete_Click(sender As Object, e As RoutedEventArgs) Handles ButtonDelete.Click
        ' Deletion happens only on OK; Cancel or closing the box leaves the backtest untouched.
        If MessageBox.Show(String.Format("Delete '{0}' and all associated data?", BacktestApp.CurrentBackTest.Title), "Delete", MessageBoxButton.OKCancel) = MessageBoxResult.OK Then
            BacktestApp.DeleteBackTest()
        End If
    End Sub
    ' protected Dispose method
    Protected Sub Dispose(disposing As Boolean)
        ' Clears the binding and drops the application reference, which also unhooks every
        ' WithEvents handler.
        If Not Me._isDisposing Then
            If disposing Then
                Me.DataContext = Nothing
                Me.BacktestApp = Nothing

                ' dispose managed resources

            End If

            ' dispose unmanaged resources

        End If
        ' Set after either path, so a second Dispose call does nothing.
        Me._isDisposing = True
    End Sub
    ' Public implementation of Dispose pattern callable by consumers. 
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Private Sub ButtonClean_Click(sender As Object, e As RoutedEventArgs) Handles ButtonClean.Click
        ' Cleaning runs only when the user confirms with OK.
        If MessageBox.Show(String.Format("Cleaning a backtest will remove all associated run and order data. " & vbCrLf & "Cleaning will not delete the backtest configuration.", BacktestApp.CurrentBackTest.Title), "Clean", MessageBoxButton.OKCancel) = MessageBoxResult.OK Then
            BacktestApp.Clean()
        End If
    End Sub

    Private Sub ButtonSaveAs_Click(sender As Object, e As RoutedEventArgs) Handles ButtonSaveAs.Click
        BacktestApp.SaveBackTestAs()
    End Sub
End Class
