' Hosts a settings form whose edited item is the application's current backtest.
' LoadAnyPublicProperty is set so the form can list any of its public properties. The form reloads
' on OnLoadNewBackTest, and its visibility follows the running state on the run and stop events.
' Its item is written to disk when the export-settings event fires. BacktestApp must be set before
' any of these events arrive.
Imports garleDor.Core
Imports garleDor.Abstracts

Partial Public NotInheritable Class BT_Preferences
    Implements IDisposable

    ''' <summary>
    ''' WithEvents makes the Handles clauses below follow whatever instance is assigned here.
    ''' </summary>
    Friend WithEvents BacktestApp As garleDor.Core.BackTestApplication
    Private _isDisposing As Boolean

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()


        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Settings.LoadAnyPublicProperty = True
    End Sub

    Public Sub LoadCurrentBackTestPreferences()
        Settings.DataFormItem = BacktestApp.CurrentBackTest

    End Sub
    ' protected Dispose method
    Protected Sub Dispose(disposing As Boolean)
        ' Releases the form item and the application reference once, which also detaches the event
        ' handlers.
        If Not Me._isDisposing Then
            If disposing Then
                Me.Settings.DataFormItem = Nothing
                Me.BacktestApp = Nothing

                ' dispose managed resources

            End If

            ' dispose unmanaged resources

        End If
        Me._isDisposing = True
    End Sub
    ' Public implementation of Dispose pattern callable by consumers. 
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub onRunTestEvent() Handles BacktestApp.OnRunTest
        DisableGUIWhileRunning()
    End Sub

    Private Sub onStopTestEvent() Handles BacktestApp.OnStopTest
        DisableGUIWhileRunning()
    End Sub

    ''' <summary>
    ''' Passes Not IsRunning, so the same call serves both the run event and the stop event.
    ''' </summary>
    Private Sub DisableGUIWhileRunning()
        Settings.Visibility = UIHelper.ToVisibilityHidden(Not BacktestApp.IsRunning)
    End Sub

    Private Sub ExportSettings(Configuration As BackTestExportConfiguration) Handles BacktestApp.OnExportBackTestSettings
        Try
            ' A False result from Export becomes an IOException naming the folder. The file base
            ' is Base_Name plus "BackTestSettings", so "Run1" gives "Run1BackTestSettings". The
            ' error reaches whoever raised the event.
            If Not GetMaster.Applications.IO.Export(Settings.DataFormItem, Configuration.Path, Configuration.Base_Name & "BackTestSettings") Then Throw New System.IO.IOException("The back-test settings could not be written to " & Configuration.Path)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Sub OnLoadNewBackTest() Handles BacktestApp.OnLoadNewBackTest
        LoadCurrentBackTestPreferences()
    End Sub

End Class
