' Hosts a scripting panel with a code tab and a form tab, and runs the current script on a
' BackgroundWorker. Clicking the command button either starts a run or cancels the one in
' progress. A start recompiles the script, gathers its parameters from the form view (the add-in
' connection goes first) and passes the master, script and parameters to DoWork. The add-in
' connection's progress and start/stop events drive the progress bar. SetStop refreshes the button
' and bar through the dispatcher after each state change.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports garleDor.Abstracts.SuperSubBaseAbstract
Partial Public NotInheritable Class ScriptingMainUI
    Inherits UserControl
    Implements Interfaces.ILayout
    Implements Interfaces.ISubscribe
    Implements IDisposable
    Public Sub LoadLayout(ByVal e As XElement) Implements Interfaces.ILayout.LoadLayout
        ' Child views read from the same keyed element; the tab index defaults to 1, not the form
        ' tab at 0, when no saved value exists.
        Dim x = GetLoadByKey(e, "ScriptingMainUI")
        If x IsNot Nothing Then
            ScriptCodeView1.LoadLayout(x)
            ScriptFormView1.LoadLayout(x)
            TabControl1.SelectedIndex = LoadAttributeShared(x, NameOf(TabControl1.SelectedIndex), 1)
        End If
    End Sub
    Public Sub SaveLayout(ByVal e As XElement) Implements Interfaces.ILayout.SaveLayout
        ' Both child views write into this one new element, so LoadLayout can later hand the same
        ' element back to each of them.
        Dim t = CreateNewXElement(Me)
        ScriptCodeView1.SaveLayout(t)
        ScriptFormView1.SaveLayout(t)
        SaveToByKey(e, "ScriptingMainUI", t)
        SaveAttributeShared(t, NameOf(TabControl1.SelectedIndex), TabControl1.SelectedIndex)
    End Sub

    Private WithEvents _proc As BackgroundWorker
    ''' <summary>
    ''' Created on first use; because the field is WithEvents, the DoWork and RunWorkerCompleted
    ''' handlers attach when it is assigned.
    ''' </summary>
    Private ReadOnly Property proc As BackgroundWorker
        Get
            If _proc Is Nothing Then _proc = New BackgroundWorker
            Return _proc
        End Get
    End Property
    ''' <summary>
    ''' Makes repeated Dispose calls run the body only once.
    ''' </summary>
    Private Disposed As Boolean = False
    Protected Sub Dispose(disposing As Boolean)
        If Not Me.Disposed Then
            If disposing Then
            End If
            Disposed = True
        End If
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Property ItemGUID() As String Implements Interfaces.ISubscribe.ItemGUID

    Private Sub btnCommand_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCommand.Click
        ' The same button toggles between start and stop, based on whether the worker is still
        ' running.
        If proc.IsBusy Then
            processcancel()
        Else
            processstart()
        End If
    End Sub
    Private Sub processcancel()
        AddInConnection.Script.StopScript()
        proc.CancelAsync()
        SetStop()
    End Sub
    Private Sub processstart()
        ' Reading AddInConnection first creates the connection and wires _AddInScriptConnection,
        ' so the OnStartScript handler can reset the progress flag.
        AddInConnection.Script.StartScript()
        Dim params() As Object = Nothing
        ScriptCodeView1.UpdateLayoutScript()
        Try
            ' The script is recompiled before each run; if no compiled object results, params
            ' stays Nothing and the script still runs.
            ScriptCodeView1.ResetCompiledObject()
            If ScriptCodeView1.CompiledObject IsNot Nothing Then
                Dim p = Scripting.ScriptingHelper.GetParameters(ScriptCodeView1.Script).Data
                Dim c = p.Count()
                Dim missinginputs As New List(Of String)
                ' This allocates c+1 slots (indices 0..c), and the resize below trims it to c. For
                ' example, c=3 gives slots 0..3, then 3 elements: the connection plus two form
                ' values.
                params = New Object(c) {}
                If c > 0 Then
                    params(0) = AddInConnection
                    If c > 1 Then
                        For x As Integer = 1 To c - 1
                            Try
                                ' A failed lookup leaves the slot Nothing, which is not reported
                                ' as missing; only a DBNull result counts as an unset input.
                                params(x) = ScriptFormView1.GetParameterValue(p(x), p(x).DefaultValue)
                            Catch ex As Exception

                            End Try
                            Try
                                If params(x) Is System.DBNull.Value Then missinginputs.Add(p(x).Name)
                            Catch ex As Exception

                            End Try
                        Next
                    End If
                End If
                Array.Resize(params, c)
                p = Nothing
                If missinginputs.Count > 0 Then
                    Dim s As String = Nothing
                    missinginputs.ForEach(Sub(w) s &= vbTab & w & vbCrLf)
                    ' Answering No switches to the form tab so the user can fill in the listed
                    ' inputs, and nothing is started.
                    If MessageBox.Show("The following form inputs are not set and the script may not run correctly." & vbCrLf & vbCrLf & s & vbCrLf & "Do you wish to continue?", "Warning!", MessageBoxButton.YesNo) = MessageBoxResult.No Then
                        SetToFormView()
                        params = Nothing
                        SetStop()
                        Return
                    End If
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("The script could not be prepared to run." & vbCrLf & vbCrLf & ex.Message, "Error", MessageBoxButton.OK)
            params = Nothing
            SetStop()
            Return
        End Try
        proc.WorkerSupportsCancellation = True
        ' The worker receives one Object array whose order DoWork unpacks by index: master,
        ' script, parameters.
        proc.RunWorkerAsync(New Object() {MasterHolder.GetMaster, ScriptCodeView1.Script, params})
        params = Nothing

        ' It runs after RunWorkerAsync, so IsBusy is normally true and the button shows the stop
        ' label.
        SetStop()
    End Sub
    Private WithEvents _AddInConnection As Addin.AddInConnection
    Private WithEvents _AddInScriptConnection As Addin.AddInScriptApplication

    Private ReadOnly Property AddInConnection As Addin.AddInConnection
        Get
            If _AddInConnection Is Nothing Then _AddInConnection = New Addin.AddInConnection(MasterHolder.GetMaster)
            If _AddInScriptConnection Is Nothing Then _AddInScriptConnection = _AddInConnection.Script
            Return _AddInConnection
        End Get
    End Property
    ''' <summary>
    ''' Cancel is set when the run reports errors, throws, or yields Nothing; otherwise the run's
    ''' data becomes the result.
    ''' </summary>
    Private Sub _proc_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles _proc.DoWork
        Dim master As Core.MasterApplication = e.Argument(0)
        Dim script As Scripting.ScriptBase = e.Argument(1)
        Dim param As Object = e.Argument(2)
        Try
            Dim runResult As Response.GenericResponse(Of Object) = Scripting.ScriptingHelper.RunScript(script, param)
            If runResult.Errors.Any Then
                e.Cancel = True
            Else
                e.Result = runResult.Data()
            End If
            If e.Result = Nothing Then e.Cancel = True
        Catch
            e.Cancel = True
        End Try

        master = Nothing
        script = Nothing
        param = Nothing
    End Sub

    Private Sub _proc_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles _proc.ProgressChanged
    End Sub

    Private Sub _proc_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles _proc.RunWorkerCompleted
        SetStop()
    End Sub

    Private Sub SetStop()
        ' It is queued on the UI thread, so IsBusy is read when the delegate runs, not when
        ' SetStop was called.
        Dispatcher.BeginInvoke(Sub()
                                   If proc.IsBusy Then
                                       btnCommand.Content = "<< Stop Script"
                                   Else
                                       btnCommand.Content = "Run Script >>"
                                       ProgressBar1.Value = 0
                                       ProgressBar1.Visibility = Windows.Visibility.Hidden
                                   End If
                               End Sub)
    End Sub

    Public Sub SetToFormView()
        TabControl1.SelectedIndex = 0
    End Sub

    Private Sub TabControl1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TabControl1.SelectionChanged
        Select Case TabControl1.SelectedIndex
            Case 0
                'load default form
                ScriptFormView1.UpdateFormView(ScriptCodeView1.getparameters)
                ScriptFormView1.UpdateFormParameters(ScriptCodeView1.FormParameters)
            Case 1
        End Select
    End Sub
    Private ProgressBarStartVisible As Boolean = False
    ''' <summary>
    ''' ProgressBarStartVisible makes the bar visible only on the first report of each run; later
    ''' reports just set the value.
    ''' </summary>
    Private Sub AddInConnection_OnProgress(Progress As Integer) Handles _AddInConnection.OnProgress
        Dispatcher.BeginInvoke(Sub()
                                   If Not ProgressBarStartVisible Then
                                       If ProgressBar1.Visibility <> Windows.Visibility.Visible Then ProgressBar1.Visibility = Windows.Visibility.Visible
                                       ProgressBarStartVisible = True
                                   End If
                                   ProgressBar1.Value = Progress
                               End Sub)
    End Sub
    Private Sub _AddInScriptConnection_OnStartScript() Handles _AddInScriptConnection.OnStartScript
        ' This resets the flag so the next progress report shows the bar again.
        ProgressBarStartVisible = False
    End Sub
    Private Sub _AddInScriptConnection_OnStopScript() Handles _AddInScriptConnection.OnStopScript
        Dispatcher.BeginInvoke(Sub()
                                   ProgressBar1.Value = 0
                                   ProgressBar1.Visibility = Windows.Visibility.Hidden
                               End Sub)
    End Sub
End Class
