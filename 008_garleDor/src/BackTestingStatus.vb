' Hosts the backtest results panel: a grid of daily runs, the trades of the chosen run, three
' summary forms, a price chart with orders and profit, a picker of SQL report files, and export of
' all of these. Events from the backtest application drive the refreshes: a loaded or stopped test
' rebuilds the run list, and a started test clears the panel. Selecting a run fills the trades
' first, then the summary forms, the report tag and the chart, because the chart reads the trade
' list that was just filled. Export opens a settings dialog and then writes each chosen part to
' files.
Imports garleDor.Abstracts
Imports garleDor.Tools
Imports garleDor.Data
Imports garleDor.Core
Imports garleDor.Data.DataContainers
Imports System.IO
Imports garleDor.Addin.MasterLicenseSystem
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Public NotInheritable Class BackTestingStatus
    Inherits UserControl
    Implements IDisposable
#Region " Properties "
    ''' <summary>
    ''' Declared WithEvents, so the Handles clauses below listen to whichever application object is
    ''' assigned here; setting it to Nothing in Dispose stops those handlers.
    ''' </summary>
    Friend WithEvents BacktestApp As BackTestApplication
    Private disposedValue As Boolean
    ''' <summary>
    ''' Run most recently drawn on the chart; the chart's interval, configuration and indicator
    ''' events redraw this run.
    ''' </summary>
    Private BT_Result_Run_Selected As BackTestRun
    ''' <summary>
    ''' Passed to the export dialog through the export configuration; ReportsSection is used only
    ''' when the detail report tab is open at export time.
    ''' </summary>
    Public Enum EnumRoute
        SummarySections
        ReportsSection
    End Enum
#End Region
#Region " Constructor "
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' The two run-level summary forms hide their import and export controls; exports go
        ' through the panel's export button instead.
        Me.Dataform2.ShowImportExportControlSection = Visibility.Hidden
        Me.DataformCurrentDay.ShowImportExportControlSection = Visibility.Hidden

    End Sub
#End Region
#Region " IDispoable "
#Region " Properties "
    ''' <summary>
    ''' Drops the view sources, the bound collections and the application reference so the control
    ''' stops holding backtest data. The flag is set even when disposing is False, so later calls do
    ''' nothing.
    ''' </summary>
    Protected Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me.BT_Result_Run_Selected = Nothing
                Me.CviewSource_BT_Result_runs.Source = Nothing
                Me.CviewSource_BT_Result_runs = Nothing
                Me.CViewSource_ReportPicker.Source = Nothing
                Me.CViewSource_ReportPicker = Nothing
                Me.ListOfReports.Clear()
                Me.ListOfReports = Nothing
                Me.Items_runs.Clear()
                Me.Items_runs = Nothing
                Me.CviewSource_BT_Result_runtrades.Source = Nothing
                Me.CviewSource_BT_Result_runtrades = Nothing
                Me.Items_Trades.Clear()
                Me.Items_Trades = Nothing
                Me.BacktestApp = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region
#Region " Event - Handlers Backtesting "
    ''' <summary>
    ''' Stores the current chart layout on the backtest before it is saved, so that
    ''' OnLoadNewBackTest can restore it through Chart1.Load.
    ''' </summary>
    Private Sub BacktestApp_BeforeSaveBackTest() Handles BacktestApp.BeforeSaveBackTest
        Me.BacktestApp.CurrentBackTest.ChartSettings = Me.Chart1.Save()
    End Sub
    Private Sub BacktestApp_OnLoadNewBackTest() Handles BacktestApp.OnLoadNewBackTest
        '_____________________________________________________
        'This Logic refreshed UI once new BackTest Is loaded
        '_____________________________________________________
        Me.Chart1.Load(Me.BacktestApp.CurrentBackTest.ChartSettings)
        ' Rebuilds the run grid for the new backtest and selects its first run, which in turn
        ' loads trades, forms and chart.
        Me.InitializeData_RunDetails()
    End Sub
    Private Sub BacktestApp_OnRunTest() Handles BacktestApp.OnRunTest
        ' A new run is starting, so the results shown for the previous run are cleared.
        Me.ClearFormFields()
    End Sub
    Private Sub BacktestApp_OnStopTest() Handles BacktestApp.OnStopTest
        ' Reloads the daily runs after the test stops, so results written during the run appear.
        Me.InitializeData_RunDetails()
    End Sub
#End Region
#Region " Functions "
    Private Sub btnExport_Click(ByVal Result_Run_ As BackTestRun, ByVal BackTest_ As BackTest)
        btnExport_Click(Result_Run_, BackTest_, EnumRoute.SummarySections)
    End Sub
    ''' <summary>
    ''' Shows the export dialog and runs the export only when the user confirms with OK. Errors
    ''' appear in a message box and are not rethrown. The completion message is skipped when the
    ''' dialog chose to name files after the strategy title. The dialog is disposed on every path.
    ''' </summary>
    Private Sub btnExport_Click(ByVal Result_Run_ As BackTestRun, ByVal BackTest_ As BackTest, ByVal route As EnumRoute)
        Dim Backtestxp As New BackTestExportConfiguration
        Backtestxp.BackTestRun = Result_Run_
        Backtestxp.BackTest = BackTest_
        Backtestxp.Route = route
        Backtestxp.BackTestApp = BacktestApp
        Backtestxp.BackTestStatus = Me
        Dim DialogBackTestExportConfiguration As New BT_ExportDialog(Backtestxp)
        DialogBackTestExportConfiguration.ShowDialog()
        If DialogBackTestExportConfiguration.Result = System.Windows.Forms.DialogResult.OK Then
            Backtestxp.StartUp()
            Dim exportFailed As Boolean = False
            Try
                Me.ExportConfiguration(Backtestxp)
            Catch ex As Exception
                exportFailed = True
                MessageBox.Show("Export failed: " & ex.Message)
            End Try
            If Not exportFailed AndAlso Not Backtestxp.Override_Basename_With_Strategy_Title Then MessageBox.Show("Export Complete!")
        End If

        DialogBackTestExportConfiguration.Dispose()
        DialogBackTestExportConfiguration = Nothing
    End Sub
    ''' <summary>
    ''' Writes each selected part into e.Path under e.Base_Name plus a suffix. For example, with
    ''' base name "bt" and a format whose extension is "csv", statistics go to bt_Statistics.csv and
    ''' the trade summary goes to bt_Trade_Summary.csv.
    ''' </summary>
    Public Sub ExportConfiguration(ByVal e As BackTestExportConfiguration)
        Try
            ' The export steps run in order. An exception in one skips the rest, but e.Complete
            ' in Finally still runs and the exception reaches the caller.
            If e.Export_Order Then e.BackTestApp.ExportOrder(e)
            If e.Export_BackTest_Settings Then e.BackTestApp.ExportBackTestSettings(e)
            If e.Export_Statistics Then
                Dim FilterOpendialogue As String = Path.Combine(e.Path, e.Base_Name & "_Statistics." & Export.GetExtension(e.Data_Output))
                ' Statistics come from the .sql reports for this backtest; a result that reports
                ' errors becomes an IOException so the caller shows a failure.
                If ExportData(FilterOpendialogue, e.Data_Output, e.BackTest.ItemGUID).Errors.HasErrors Then Throw New IOException("Could not write " & FilterOpendialogue)
            End If
            If e.Export_Trade_Summary Then
                Dim FilterOpendialogue As String = Path.Combine(e.Path, e.Base_Name & "_Trade_Summary." & Export.GetExtension(e.Data_Output))
                ' The trade summary comes from the daily runs and trades tables of the current
                ' backtest, not from the reports.
                If ExportData(FilterOpendialogue, e.Data_Output).Errors.HasErrors Then Throw New IOException("Could not write " & FilterOpendialogue)
            End If
            If e.Export_Image_Snap_Shot Then ExportSnapshot(e)
        Finally
            e.Complete()
        End Try
    End Sub
    ''' <summary>
    ''' Removes only the listed columns that exist, so names missing from the table are ignored
    ''' instead of throwing.
    ''' </summary>
    Public Sub RemoveColumns(ByVal t As DataTable, s As List(Of String))
        For Each Item As String In s
            If Not t.Columns(Item) Is Nothing Then t.Columns.Remove(Item)
        Next
    End Sub
    ''' <summary>
    ''' Builds a two-table dataset named Backtest and Trades for the current backtest and hands it
    ''' to the exporter. Both tables are copies, so removing key and GUID columns here does not
    ''' change the tables the application returns.
    ''' </summary>
    Private Function ExportData(ByVal strFile As String, ByVal Format As Export.ExportFormats) As ExportArgument
        Try


        Catch ex As Exception
        End Try

        Dim dset As New DataSet

        '-------------------------
        Dim colstoremove As New List(Of String)

        Dim sdtReport = New DataTable("Backtest")
        sdtReport = Me.BacktestApp.Data_GetDailyBackTestRuns(Me.BacktestApp.CurrentBackTest).Copy
        sdtReport.TableName = "Backtest"

        colstoremove.Add("DataOwnerKey")
        colstoremove.Add("ItemGUID")
        colstoremove.Add("LoopState")
        colstoremove.Add("BackTestGUID")
        RemoveColumns(sdtReport, colstoremove)


        Dim sdtTrade = New DataTable("Trades")

        sdtTrade = Me.BacktestApp.Data_GetAllDailyTrades(Me.BacktestApp.CurrentBackTest).Copy
        sdtTrade.TableName = "Trades"

        ' The same list is reused, so it must be cleared before the trade column names are added.
        colstoremove.Clear()
        colstoremove.Add("BackTestGUID")
        colstoremove.Add("BackTestRunGUID")
        colstoremove.Add("OrderGroupGUID")
        colstoremove.Add("ItemGUID")
        RemoveColumns(sdtTrade, colstoremove)


        dset.Tables.Add(sdtReport)
        dset.Tables.Add(sdtTrade)
        '-------------------------

        Return (Export.ExportData(dset, strFile, Format))

    End Function
    ''' <summary>
    ''' Runs every .sql file at the top level of the reports folder for the given backtest. Each
    ''' non-empty result becomes one table named after the report title. Reports that return Nothing
    ''' are left out. DataSet.Tables.Add throws on a repeated table name, so two reports with the
    ''' same title would end the export.
    ''' </summary>
    Private Function ExportData(ByVal strFile As String, ByVal Format As Export.ExportFormats, ByVal BackTestGUID As String) As ExportArgument

        Dim gFileList = Directory.GetFiles(Me.GetReportsPath, "*.sql", SearchOption.TopDirectoryOnly).ToList
        Dim dsetData As New DataSet
        Dim BackTestRunReportReference As BackTestRunReportReference
        Dim Table_Report As DataTable
        gFileList.ForEach(Sub(sfil As String)
                              BackTestRunReportReference = New BackTestRunReportReference(New FileInfo(sfil))
                              ' The reference must carry the backtest GUID before GetReport runs,
                              ' because the report is scoped by it.
                              BackTestRunReportReference.BacktestItemGUID = BackTestGUID
                              Table_Report = Me.BacktestApp.GetReport(BackTestRunReportReference)
                              If Not Table_Report Is Nothing Then
                                  Table_Report.TableName = BackTestRunReportReference.Title
                                  dsetData.Tables.Add(Table_Report.Copy)
                              End If

                          End Sub)

        Return (Export.ExportData(dsetData, strFile, Format))

    End Function
    ''' <summary>
    ''' Binds the run grid to Items_runs through a view source the first time only, then refills the
    ''' collection with one BackTestRun per daily row. If loading fails, the grid is unbound. The
    ''' label always shows the count, for example "Daily Backtests : 12" for twelve rows.
    ''' </summary>
    Private Sub LoadRunsData()
        Dim sBackTestRuns As DataTable
        Try
            If Me.Grid_Runs.ItemsSource Is Nothing Then
                'Add DataModel and Source
                Me.Grid_Runs.Cursor = Cursors.Hand
                Me.Grid_Runs.CanUserDeleteRows = False
                Me.Grid_Runs.CanUserAddRows = False
                Me.CviewSource_BT_Result_runs.Source = Me.Items_runs
                Me.Grid_Runs.ItemsSource = Me.CviewSource_BT_Result_runs.View
            End If
            sBackTestRuns = Me.BacktestApp.Data_GetDailyBackTestRuns(Me.BacktestApp.CurrentBackTest)
            Me.Items_runs.Clear()
            If Not sBackTestRuns Is Nothing Then
                For Each sBackTestRun As Object In sBackTestRuns.Rows
                    Me.Items_runs.Add(New BackTestRun(sBackTestRun))
                Next
            End If

        Catch
            Me.Grid_Runs.ItemsSource = Nothing
        End Try
        ' Reads the count after the Try, so a failed load still updates the label with however
        ' many runs were added before the error.
        Me.DailyBacktests_Label.Text = "Daily Backtests : " & Me.Items_runs.Count
    End Sub
    ''' <summary>
    ''' Sets the trades label to the run's OrdersAssociated value and its start day in long date
    ''' form. It binds the trade grid once, then refills Items_Trades with one BackTestOrderList per
    ''' trade row. If it fails, the trade grid is unbound.
    ''' </summary>
    Private Sub LoadTradesData(ByVal SelectedRun As BackTestRun)
        Dim sTrade As DataTable
        Try
            Me.TradesLabel.Text = String.Format("{0} Trades : {1}", SelectedRun.OrdersAssociated, SelectedRun.StartTimeOfDay.ToString("D"))
            Me.Items_Trades.Clear()
            If Me.Grid_RunOrders.ItemsSource Is Nothing Then
                'Add DataModel and Source
                Me.Grid_RunOrders.CanUserAddRows = False
                Me.Grid_RunOrders.CanUserDeleteRows = False
                Me.Grid_RunOrders.Cursor = Cursors.Hand
                Me.CviewSource_BT_Result_runtrades.Source = Me.Items_Trades
                Me.Grid_RunOrders.ItemsSource = Me.CviewSource_BT_Result_runtrades.View
            End If

            sTrade = Me.BacktestApp.Data_GetDailyTrades(SelectedRun)
            If Not sTrade Is Nothing Then
                For Each Trade As DataRow In sTrade.Rows
                    Me.Items_Trades.Add(New BackTestOrderList(Trade))
                Next
            End If
        Catch
            Me.Grid_RunOrders.ItemsSource = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Resets chart, first summary form, selected run GUID, trade grid binding and both labels to
    ''' their empty state; the run grid itself is refilled separately by LoadRunsData.
    ''' </summary>
    Private Sub ClearFormFields()
        Me.Chart1.Clear()
        Me.Dataform1.Clear()
        Me.SelectedRunGUID = Nothing
        Me.Grid_RunOrders.ItemsSource = Nothing
        Me.DailyBacktests_Label.Text = "Daily Backtests"
        Me.TradesLabel.Text = "Trades"
    End Sub
    ''' <summary>
    ''' Bound to the run grid through CviewSource_BT_Result_runs; holds BackTestRun items.
    ''' </summary>
    Public Property Items_runs As New GSObservableCollection
    ''' <summary>
    ''' Bound to the trade grid; LoadChartData casts these items to OrderList to draw orders and
    ''' profit.
    ''' </summary>
    Public Property Items_Trades As New GSObservableCollection
#Region " Properties "
    ''' <summary>
    ''' Strategy index and loop state of the selected run, kept for the send-to-model button.
    ''' </summary>
    Private _StrategyIndex As Integer,
            _LoopState As String,
            CviewSource_BT_Result_runs As New CollectionViewSource,
            CviewSource_BT_Result_runtrades As New CollectionViewSource,
            CViewSource_Report_List As New CollectionViewSource
    Public SelectedRunGUID As String
#End Region
#Region " Sub "

#Region " UI "
    ''' <summary>
    ''' Fills the three report-style forms: the whole backtest summary, the summary info for the
    ''' backtest and this run, and the summary of this run alone. It also records the run's strategy
    ''' index and loop state for btnSendToModelOrder.
    ''' </summary>
    Private Sub LoadUIData(ByVal SelectedRun As BackTestRun)
        Me._StrategyIndex = SelectedRun.StrategyIndex
        Me._LoopState = SelectedRun.LoopState


        Me.Dataform1.DisplayStyle = DataForm.EnumDisplayStyle.Report
        Me.Dataform1.LoadAnyPublicProperty = True
        Me.Dataform1.ControlsMargin = New Thickness(2)
        Me.Dataform1.ProcessObject(Me.BacktestApp.GetBackTestSummary(Me.BacktestApp.CurrentBackTest))

        Me.Dataform2.DisplayStyle = DataForm.EnumDisplayStyle.Report
        Me.Dataform2.LoadAnyPublicProperty = True
        Me.Dataform2.ControlsMargin = New Thickness(2)
        Me.Dataform2.ProcessObject(Me.BacktestApp.GetBackSummaryInfo(Me.BacktestApp.CurrentBackTest, SelectedRun))

        Me.DataformCurrentDay.DisplayStyle = DataForm.EnumDisplayStyle.Report
        Me.DataformCurrentDay.LoadAnyPublicProperty = True
        Me.DataformCurrentDay.ControlsMargin = New Thickness(2)
        Me.DataformCurrentDay.ProcessObject(Me.BacktestApp.GetBackRunSummary(Me.BacktestApp.CurrentBackTest, SelectedRun))

    End Sub
#End Region
#Region " Chart "
    ''' <summary>
    ''' Re-entry guard: chart calls made while a load is in progress, such as chart events raised by
    ''' Clear or SetChartData, return at once instead of starting a nested load.
    ''' </summary>
    Dim disBoolean As Boolean
    Private Sub LoadChartData(ByVal SelectedRun As BackTestRun)
        If disBoolean Then Exit Sub
        disBoolean = True
        Try
            Me.Chart1.Clear()
            Me.BT_Result_Run_Selected = SelectedRun

            Dim Symbol As String = Me.BacktestApp.GetBackTestSymbol(SelectedRun)

            ' Without a symbol for the run nothing is drawn, and the chart stays as cleared above.
            If Symbol <> Nothing Then
                Dim HistoricalDataPointChain As New HistoricalDataPointChain

                ' One-minute bars are the fallback when the backtest's preferred interval cannot
                ' be read.
                Dim range As HistQuoteDataBaseRequest.EnumBarInterval = HistQuoteDataBaseRequest.EnumBarInterval.oneMinute

                Try
                    range = Me.BacktestApp.CurrentBackTest.Prefered_Trading_Interval
                Catch
                End Try

                Try
                    Dim tempData As HistoricalDataPointChain
                    Dim oquote As Quote = CType(Me.BacktestApp.CurrentBackTest.Order.Quote.CopyUsingBinary, Quote)
                    oquote = New Quote(Symbol)
                    Dim histDataRequest As New HistQuoteDataBaseRequest
                    histDataRequest.Quote = CType(oquote.CopyUsingBinary, Quote)
                    HistoricalDataPointChain.Symbol = oquote.symbol
                    tempData = New HistoricalDataPointChain
                    ' The request covers the run's start to end time. Loaded data is added only
                    ' within that window, so the chart shows a single trading day.
                    histDataRequest = Me.BacktestApp.GetDefaultHistQuoteDataRequest(oquote, SelectedRun.StartTimeOfDay, SelectedRun.EndTimeOfDay, SelectedRun.StartTimeOfDay)
                    With histDataRequest
                        .Interval = range
                        .SaveChartToDisk = True
                        .AppendsQuoteData = False
                        .UseSyncStartEndTimeLogic = False
                    End With

                    tempData = Me.BacktestApp.Master.Applications.Data.LoadChartDataFromDiskAndConvertIfNeed(histDataRequest)
                    ' If the disk load fails, the chain stays empty and an empty chart is still
                    ' drawn below.
                    If Not tempData Is Nothing Then HistoricalDataPointChain.AddRange(tempData, SelectedRun.StartTimeOfDay, SelectedRun.EndTimeOfDay)


                Catch ex As Exception

                End Try


                Me.Chart1.GSChart1.Clear()
                Me.Chart1.GSChart1.Clear()
                Me.Chart1.GSChart1.SetChartData(CType(HistoricalDataPointChain.Copy, HistoricalDataPointChain))
                ' Pins the visible day on the chart to the run's start and end times.
                Me.Chart1.GSChart1.SetCustomDayDate(SelectedRun.StartTimeOfDay, SelectedRun.EndTimeOfDay)

                Try
                    ' Depends on LoadTradesData having filled Items_Trades for this same run; the
                    ' selection handler calls it first for that reason.
                    Dim particulardateorders As List(Of OrderList) = Items_Trades.Cast(Of OrderList).ToList

                    Me.Chart1.LoadProfitStudy(particulardateorders, HistoricalDataPointChain.Data)
                    Me.Chart1.LoadOrders(particulardateorders)
                Catch
                End Try

                Me.Chart1.FitToView()


            End If
        Catch ex As Exception

        End Try
        disBoolean = False
    End Sub
#End Region
#End Region
    ''' <summary>
    ''' Each loader runs in its own Try, so a failure in trades, forms, report tag or chart does not
    ''' stop the later steps. The order matters: trades first, because the chart reads them.
    ''' </summary>
    Private Sub Grid_Runs_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles Grid_Runs.SelectionChanged

        If Not Me.Grid_Runs.SelectedItem Is Nothing Then
            If TypeOf Me.Grid_Runs.SelectedItem Is BackTestRun Then
                Dim Backtestrun As BackTestRun = CType(Me.Grid_Runs.SelectedItem, BackTestRun)

                Try
                    Me.LoadTradesData(Backtestrun)
                Catch
                End Try

                Try
                    Me.LoadUIData(Backtestrun)
                Catch
                End Try
                Try

                    Me.LoadDetailData(Backtestrun)
                Catch
                End Try
                Try
                    Me.LoadChartData(Backtestrun)
                Catch
                End Try
            End If
        End If


    End Sub
    ''' <summary>
    ''' Clears the panel, reloads runs and selects the first run and the first report. Each
    ''' selection raises its grid's SelectionChanged, and that handler does the actual loading. The
    ''' export button state is set last.
    ''' </summary>
    Private Sub InitializeData_RunDetails()
        Me.ClearFormFields()

        Me.LoadRunsData()

        Try
            If Me.Grid_Runs.Items.Count > 0 Then Me.Grid_Runs.SelectedItem = Me.Grid_Runs.Items(0)
        Catch
        End Try

        Try
            ' The picker is filled only when the report tab is first opened, so before that it has
            ' no items and nothing is selected here.
            If Me.Grid_DetailReportPicker.Items.Count > 0 Then Me.Grid_DetailReportPicker.SelectedItem = Me.Grid_DetailReportPicker.Items(0)
        Catch
        End Try
        Me.UpdateExportButton()


    End Sub

    ''' <summary>
    ''' Export is enabled only while the selected run-grid item is a BackTestRun.
    ''' </summary>
    Public Sub UpdateExportButton()


        If Me.Grid_Runs.SelectedItem Is Nothing Then
            Me.ButtonExport.IsEnabled = False
        Else
            Me.ButtonExport.IsEnabled = TypeOf Grid_Runs.SelectedItem Is BackTestRun
        End If
    End Sub


    Private Sub ButtonExport_Click(sender As Object, e As RoutedEventArgs) Handles ButtonExport.Click
        ' With the report tab open, the export dialog starts on the reports route; otherwise it
        ' starts on the summary route.
        If Me.ReportDetails.IsSelected Then
            btnExport_Click(CType(Me.Grid_Runs.SelectedItem, BackTestRun), Me.BacktestApp.CurrentBackTest, EnumRoute.ReportsSection)
            Exit Sub
        End If

        btnExport_Click(CType(Me.Grid_Runs.SelectedItem, BackTestRun), Me.BacktestApp.CurrentBackTest)

    End Sub

    Public Sub InitializeFormData()
        Me.InitializeData_RunDetails()

    End Sub
#Region " LoadLastRanOrder "

    Private Sub btnSendToModelOrder_Click(sender As Object, e As RoutedEventArgs) Handles btnSendToModelOrder.Click
        ' Asks first, because loading the run's order and strategy replaces the current order
        ' model and strategy. It uses the strategy index and loop state kept by LoadUIData.
        If MessageBox.Show("This action will overwrite your current order model and strategy. Continue?", "Export", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
            Me.BacktestApp.LoadLastRanOrder(Me._StrategyIndex, Me._LoopState)
        End If
    End Sub

#End Region

#Region " Detail Report "
    Public Property Items_DetailedReport As New GSObservableCollection
    ''' <summary>
    ''' The Reports subfolder of the application folder; both the report picker and the statistics
    ''' export list its .sql files, so they see the same reports.
    ''' </summary>
    Public Function GetReportsPath() As String
        Return MasterHolder.GetMaster.Applications.IO.GetApplicationPathFolder(garleDor.Addin.AddInSystemInfoApplication.EnumSubDirectory.Reports)
    End Function

    Private Sub LoadDetailData(selectedRun As BackTestRun)
        ' Keeps the run's backtest GUID on the picker's Tag; the picker selection handler copies
        ' it into each report before running it.
        Me.Grid_DetailReportPicker.Tag = selectedRun.BackTestGUID
    End Sub
    Public Property ListOfReports As New GSObservableCollection
    Dim CViewSource_ReportPicker As New CollectionViewSource
    ''' <summary>
    ''' Fills the picker only once per control: after the first fill the list is non-empty and the
    ''' method returns at once. Grid binding is also set up only on the first call.
    ''' </summary>
    Private Sub LoadReportPickerData2()
        If Me.ListOfReports.Count > 0 Then Exit Sub
        Me.ListOfReports.Clear()

        If Me.Grid_DetailReportPicker.ItemsSource Is Nothing Then
            With Me.Grid_DetailReportPicker
                .CanUserAddRows = False
                .CanUserDeleteRows = False
                .AutoGenerateColumns = False
                .Cursor = Cursors.Hand
            End With
            Me.CViewSource_ReportPicker.Source = Me.ListOfReports
            Me.Grid_DetailReportPicker.ItemsSource = Me.CViewSource_ReportPicker.View
        End If


        Dim gFileList = Directory.GetFiles(Me.GetReportsPath, "*.sql", SearchOption.TopDirectoryOnly).ToList

        gFileList.ForEach(Sub(sFile) _
                              Me.ListOfReports.Add(New BackTestRunReportReference(New FileInfo(sFile))))

        Me.Grid_DetailReportPicker.UpdateLayout()

    End Sub


#End Region


    Private Sub Chart1_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Chart1.Loaded
    End Sub
    ''' <summary>
    ''' Saves the chosen interval on the current backtest, so later loads and saves use it, then
    ''' redraws the selected run at that interval.
    ''' </summary>
    Private Sub Chart1_OnChartIntervalChange(ByVal intervalrange As Data.HistQuoteDataBaseRequest.EnumBarInterval) Handles Chart1.OnChartIntervalChange
        Try
            Me.BacktestApp.CurrentBackTest.Prefered_Trading_Interval = intervalrange
        Catch
        End Try
        LoadChartData(Me.BT_Result_Run_Selected)
    End Sub
    Private Sub Chart1_OnConfigurationChanged() Handles Chart1.OnConfigurationChanged
        Me.LoadChartData(Me.BT_Result_Run_Selected)
    End Sub
    Private Sub Chart1_OnIndicatorsChanged() Handles Chart1.OnIndicatorsChanged
        LoadChartData(Me.BT_Result_Run_Selected)
    End Sub
    Private Sub Chart1_OnLoadChartMenus() Handles Chart1.OnLoadChartMenus
        Me.FixMenus()
    End Sub
    ''' <summary>
    ''' Collapses all root chart menus, then shows indices 0 and 2 to 8. Index 1 stays collapsed
    ''' from the first call, and index 9 is collapsed again explicitly.
    ''' </summary>
    Public Sub FixMenus()
        Try
            With Me.Chart1.GSChart1
                .ShowHideAllRootMenu(Visibility.Collapsed, True)

                .ShowHideRootMenuByIndex(0, Visibility.Visible)
                .ShowHideRootMenuByIndex(2, Visibility.Visible)
                .ShowHideRootMenuByIndex(3, Visibility.Visible)
                .ShowHideRootMenuByIndex(4, Visibility.Visible)
                .ShowHideRootMenuByIndex(5, Visibility.Visible)
                .ShowHideRootMenuByIndex(6, Visibility.Visible)
                .ShowHideRootMenuByIndex(7, Visibility.Visible)
                .ShowHideRootMenuByIndex(8, Visibility.Visible)
                .ShowHideRootMenuByIndex(9, Visibility.Collapsed)

            End With
        Catch ex As Exception

        End Try
    End Sub
#Region " DetailReport Section"
    ''' <summary>
    ''' Attaches the GUID of the selected run's backtest, taken from the Tag, to the chosen report
    ''' and shows its results.
    ''' </summary>
    Private Sub Grid_DetailReportPicker_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) _
                Handles Grid_DetailReportPicker.SelectionChanged
        If Not Me.Grid_DetailReportPicker.SelectedItem Is Nothing Then
            Dim brr As BackTestRunReportReference = CType(Me.Grid_DetailReportPicker.SelectedItem, BackTestRunReportReference)
            brr.BacktestItemGUID = Me.Grid_DetailReportPicker.Tag
            LoadDetailReportData(brr)
        End If
    End Sub
    Private Sub TabControl4_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) _
                                    Handles TabControl4.SelectionChanged
        ' The report list is loaded the first time the report tab is shown; on that tab the export
        ' and send-to-model buttons are collapsed.
        If Me.ReportDetails.IsSelected Then LoadReportPickerData2()
        Me.ButtonExport.Visibility = If(Me.ReportDetails.IsSelected, Visibility.Collapsed, Visibility.Visible)
        Me.btnSendToModelOrder.Visibility = If(Me.ReportDetails.IsSelected, Visibility.Collapsed, Visibility.Visible)
    End Sub
    ''' <summary>
    ''' Returns without querying when no backtest GUID is attached, as before any run is selected. A
    ''' report that returns Nothing is shown as an empty table rather than leaving old rows in
    ''' place.
    ''' </summary>
    Private Sub LoadDetailReportData(selectedRun As BackTestRunReportReference)
        If selectedRun.BacktestItemGUID = Nothing Then Exit Sub
        Dim Datatable As DataTable = Me.BacktestApp.GetReport(selectedRun)
        If Datatable Is Nothing Then Datatable = New DataTable
        Me.Grid_DetailReports.Cursor = Cursors.Hand
        Me.Grid_DetailReports.ItemsSource = Datatable.DefaultView
    End Sub
    ''' <summary>
    ''' Saves an image of the whole control. The file name is the base name, then "_SnapShot.", then
    ''' the enum name of the image format. Any error is rethrown, so ExportConfiguration still calls
    ''' Complete and the dialog caller shows the failure.
    ''' </summary>
    Private Sub ExportSnapshot(e As BackTestExportConfiguration)
        Try
            Dim filename As String = Path.Combine(e.Path, String.Concat(e.Base_Name, "_SnapShot.", e.Image_Output.ToString))
            ToolSet.SaveToImage(Me, filename, e.Image_Output)
        Catch ex As Exception
            Throw
        End Try

    End Sub
#End Region
#End Region
End Class
