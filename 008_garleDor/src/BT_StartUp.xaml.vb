' Lets the user pick, load, create, export or import backtests from a combo box listing all of the
' application's backtests. InitializeFormData runs after BacktestApp is set. It binds the combo
' box to Items through a CollectionViewSource that shows each Title, then fills the list.
' LoadTestTitles refills Items after any save or delete and keeps the previous selection by GUID.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Collections.ObjectModel
Imports garleDor.Core
Imports garleDor.Abstracts
Imports System.Windows.Data
Imports garleDor.Helpers
Imports System.IO

Partial Public NotInheritable Class BT_StartUp
    Implements IDisposable

    Friend WithEvents BacktestApp As garleDor.Core.BackTestApplication


    ''' <summary>
    ''' Its View wraps Items, so the combo box sees additions and removals without rebinding.
    ''' </summary>
    Dim BackTestTitleComboBoxSource As New CollectionViewSource
    Public Items As New ObservableCollection(Of BackTest)
    Private _isDisposing As Boolean


    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        BacktestApp.CreateNewBackTest()
    End Sub

    Private Sub ImportBackTest()
        Dim ofd As Forms.OpenFileDialog = New Forms.OpenFileDialog()
        ' The default folder is Data\Common\BackTest\ beside the executing assembly. For example,
        ' C:\App\garleDor.dll gives C:\App\Data\Common\BackTest\.
        Dim path As String = Reflection.Assembly.GetExecutingAssembly.Location
        path = path.Substring(0, path.LastIndexOf("\")) & "\Data\Common\BackTest\"
        If Not IO.Directory.Exists(path) Then
            ' A failure to create the folder is ignored, and the dialog still opens.
            Try
                IO.Directory.CreateDirectory(path)
            Catch

            End Try
        End If

        With ofd
            .InitialDirectory = path
            .Multiselect = False
            .CheckFileExists = True
            ' The format places "ibkt" twice, so only *.ibkt files are listed.
            .Filter = String.Format("garleDor Backtest (*.{0})|*.{0}", "ibkt")
        End With

        If (ofd.ShowDialog = System.Windows.Forms.DialogResult.OK) Then
            ImportBackTest(ofd.FileName)
        End If

        ofd = Nothing
    End Sub

    Private Sub ImportBackTest(File As String)


    End Sub
    Public Sub InitializeFormData()

        BackTestTitleComboBoxSource.Source = Items
        ComboBox1.DisplayMemberPath = "Title"
        ComboBox1.ItemsSource = BackTestTitleComboBoxSource.View
        LoadTestTitles()
    End Sub


    Public Sub LoadTestTitles()
        ' The selection is remembered by ItemGUID because Items.Clear discards the selected
        ' object, and reloaded backtests are new instances.
        Dim SelectedTestTitleGUID As String = Nothing
        Dim SelectedTestTitleIDX As Integer = -1
        If Me.ComboBox1.SelectedValue IsNot Nothing Then
            SelectedTestTitleGUID = DirectCast(Me.ComboBox1.SelectedValue, BackTest).ItemGUID
        End If

        Items.Clear()

        ' Iterates a ToList snapshot of GetAllBacktest while filling Items.
        For Each BackTest As BackTest In BacktestApp.GetAllBacktest.ToList()
            Items.Add(BackTest)
            ' If the previous GUID matches the third backtest added, Count is 3 and the restored
            ' index is 2.
            If BackTest.ItemGUID = SelectedTestTitleGUID Then
                SelectedTestTitleIDX = Items.Count - 1
            End If
        Next
        If SelectedTestTitleIDX > -1 Then
            ComboBox1.SelectedIndex = SelectedTestTitleIDX
        End If


        ' If nothing was restored, the selection falls back to the first item; an empty list
        ' leaves no selection.
        If ComboBox1.Items.Count > 0 AndAlso ComboBox1.SelectedIndex < 0 Then
            ComboBox1.SelectedIndex = 0

        End If
    End Sub
    ' protected Dispose method
    Protected Sub Dispose(disposing As Boolean)
        If Not Me._isDisposing Then
            If disposing Then
                ' Detaches the event handlers and unbinds the view source before dropping the
                ' list.
                Me.BacktestApp = Nothing
                Me.BackTestTitleComboBoxSource.Source = Nothing
                Me.BackTestTitleComboBoxSource = Nothing
                Me.Items = Nothing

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

    Private Sub onDeleteBackTestEvent() Handles BacktestApp.OnDeleteBackTest
        LoadTestTitles()
    End Sub

    Private Sub AfterSavebackTestEvent() Handles BacktestApp.AfterSaveBackTest
        LoadTestTitles()
    End Sub

    Private Sub ButtonLoad_Click(sender As Object, e As RoutedEventArgs) Handles ButtonLoad.Click
        ' Does nothing when there is no selection or the selected value is not a BackTest.
        If Me.ComboBox1.SelectedValue Is Nothing OrElse TypeOf (Me.ComboBox1.SelectedValue) IsNot BackTest Then Exit Sub
        BacktestApp.LoadBackTest(DirectCast(Me.ComboBox1.SelectedValue, BackTest))
    End Sub

    Private Sub ButtonExport_Click(sender As Object, e As RoutedEventArgs) Handles ButtonExport.Click
        BacktestApp.Export()
    End Sub

    Private Sub ButtonImport_Click(sender As Object, e As RoutedEventArgs) Handles ButtonImport.Click
        BacktestApp.Import()
    End Sub
End Class
