' Builds the indicator legend, resets and reloads the chart, keeps the menu labels current and
' exports the chart in several formats. The PrepareIndicator overloads build legend rows through
' PrepareNewIndicator into ChartTechicalsList. Each row's checkbox carries an indicator ID in its
' Tag, so IndicatorChecked can show or hide matching price-plotter children and strategy items.
' ClearAllIndicators detaches those handlers before emptying the list. SetChartData runs Clear,
' stores the new data and redraws; the Loaded handler wires cursor readouts and viewport syncing
' across the price, volume and technical plotters. The order of the export dialog filters fixes
' the FilterIndex cases that SaveExportData handles.
Imports garleDor.Abstracts.MarketMath
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Research.DynamicDataDisplay.Charts.Axes
Imports Microsoft.Research.DynamicDataDisplay
Imports Microsoft.Research.DynamicDataDisplay.DataSources
Imports Microsoft.Research.DynamicDataDisplay.Charts
Imports Microsoft.Research.DynamicDataDisplay.Charts.Navigation
Imports garleDor.Addin
Imports garleDor.Abstracts
Imports System.Windows.Media

Partial Public Class GSChart
    Inherits UserControl

    ''' <summary>
    ''' Builds one legend row (checkbox, swatch panel, name text), adds it to ChartTechicalsList and
    ''' returns it. Callers rely on this child order: index 1 is the swatch panel and index 2 is the
    ''' TextBlock.
    ''' </summary>
    Private Function PrepareNewIndicator(ByVal IndicatorID As String, ByVal defaultVisible As Boolean) As StackPanel
        Dim st As New StackPanel
        Dim stIndicator As New StackPanel
        Dim txtName As New TextBlock

        st.Orientation = Orientation.Horizontal
        Dim chk As New CheckBox
        chk.IsChecked = defaultVisible
        chk.Tag = IndicatorID
        chk.Margin = New Thickness(0, 3, 0, 0)
        ' Both events go to one handler, which reads IsChecked to decide between showing and
        ' hiding; ClearAllIndicators must remove both subscriptions.
        AddHandler chk.Checked, AddressOf IndicatorChecked
        AddHandler chk.Unchecked, AddressOf IndicatorChecked
        With stIndicator
            .Margin = New Thickness(2)
            ' The swatch is pinned to a 10-unit height, and MinWidth keeps it at least 10 wide.
            ' This lets the Color overload show a 10x10 square even though it adds no children.
            .Height = 10
            .MinHeight = .Height
            .MaxHeight = .Height
            .MinWidth = .Height
        End With
        With txtName
            .Margin = New Thickness(2)
            .FontSize = 12
        End With
        With st
            .Children.Add(chk)
            .Children.Add(stIndicator)
            .Children.Add(txtName)
        End With
        ' The row is attached here, so callers must not add the returned panel to the list again.
        ChartTechicalsList.Children.Add(st)
        Return st
    End Function

    ''' <summary>
    ''' Detaches IndicatorChecked from every checkbox one level inside each row, then empties the
    ''' list. Any exception is swallowed, so a failure part way leaves the list as it is.
    ''' </summary>
    Private Sub ClearAllIndicators()
        Try
            For Each obj In ChartTechicalsList.Children
                If TypeOf obj Is StackPanel Then
                    For Each obj2 In CType(obj, StackPanel).Children
                        If TypeOf obj2 Is CheckBox Then
                            RemoveHandler CType(obj2, CheckBox).Checked, AddressOf IndicatorChecked
                            RemoveHandler CType(obj2, CheckBox).Unchecked, AddressOf IndicatorChecked
                        End If
                    Next
                End If
            Next
            ChartTechicalsList.Children.Clear()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the add-in's ItemGUID as the indicator ID and its Title as the legend text.
    ''' </summary>
    Private Sub PrepareIndicator(ByVal AddinReference As InputAndAddinReference, ByVal lprice As Pen, ByVal DefaultVisible As Boolean)
        PrepareIndicator(AddinReference.ItemGUID, AddinReference.Title, lprice, DefaultVisible)
    End Sub

    ''' <summary>
    ''' Line-style legend entry: a bar as wide as the pen's thickness and as tall as the swatch,
    ''' filled with the pen's brush. For example, a pen of thickness 2 gives a 2x10 bar.
    ''' </summary>
    Private Sub PrepareIndicator(ByVal IndicatorID As String, AddinName As String, ByVal lprice As Pen, defaultVisible As Boolean)
        Dim st = PrepareNewIndicator(IndicatorID, defaultVisible)
        ' Depends on the child order set up in PrepareNewIndicator.
        Dim stIndicator = CType(st.Children(1), StackPanel)
        Dim stLine As New StackPanel
        With stLine
            .Width = lprice.Thickness
            .Height = stIndicator.Height
            .Background = lprice.Brush
            ' Freeze is called only when CanFreeze is true, because WPF throws when asked to
            ' freeze a brush that cannot be frozen.
            If .Background.CanFreeze Then
                .Background.Freeze()
            End If
        End With

        stIndicator.Children.Add(stLine)
        WritePriceIndicatorText(AddinName, CType(st.Children(2), TextBlock))

        ' Forces a layout pass right away so the new row is measured before the method returns.
        ChartTechicalsList.UpdateLayout()
    End Sub

    Private Sub PrepareIndicator(ByVal AddinReference As InputAndAddinReference, ByVal br As Color, ByVal DefaultVisible As Boolean)
        PrepareIndicator(AddinReference.ItemGUID, br, DefaultVisible, AddinReference.Title)
    End Sub

    ''' <summary>
    ''' Fill-style legend entry: the swatch itself is painted with the color. The parameter order
    ''' differs from the Pen overload (color before visibility, name last).
    ''' </summary>
    Private Sub PrepareIndicator(ByVal IndicatorID As String, ByVal br As Color, ByVal DefaultVisible As Boolean, ByVal AddinName As String)
        Dim st = PrepareNewIndicator(IndicatorID, DefaultVisible)
        Dim stIndicator = CType(st.Children(1), StackPanel)
        stIndicator.Background = New SolidColorBrush(br)


        WritePriceIndicatorText(AddinName, CType(st.Children(2), TextBlock))
    End Sub

    Private Sub WritePriceIndicatorText(ByVal AddinReference As InputAndAddinReference, ByVal txt As TextBlock)

        ' The legend text joins the add-in title and the input subtitle with " - ".
        WritePriceIndicatorText(AddinReference.Addin.Title & " - " & AddinReference.Input.SubTitle, txt)

    End Sub


    Private Sub WritePriceIndicatorText(ByVal Text As String, ByVal txt As TextBlock)
        txt.Text = Text
    End Sub

    ''' <summary>
    ''' Resets the chart to empty. Graph data sources are detached first, then the cached point sets
    ''' and the data sources are dropped, so the next draw starts from fresh data.
    ''' </summary>
    Public Sub Clear()
        ClearTechnicalData()

        MarkerPointsGraph1.DataSource = Nothing
        VolumeChart.DataSource = Nothing
        MainChartPriceLine.DataSource = Nothing

        _HistoricalDataPoints = Nothing
        _HistoricalPriceLinePoints = Nothing
        _HistoricalVolumePoints = Nothing

        PriceDataSource = Nothing
        TechnicalDataSource = Nothing
        VolumeDataSource = Nothing
    End Sub

    Public Sub SetChartData(ByVal h As garleDor.Data.HistoricalDataPointChain)
        ' Clear runs before the null check, so passing Nothing leaves an empty chart.
        Clear()
        If h Is Nothing Then Exit Sub
        ChartData = h
        ' Charts.Quote is replaced only when the data carries a symbol; otherwise the previous
        ' quote stays.
        If h.Symbol <> Nothing Then Charts.Quote = New Abstracts.Quote(h.Symbol)
        ' True routes RefreshChart to DrawNewChart, so indicators are recomputed for the new data.
        RefreshChart(True)
    End Sub

    Private Sub GSChart_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' A new ItemGUID is assigned every time Loaded fires.
        Me.ItemGUID = System.Guid.NewGuid.ToString
        PopulateCustomDateTime()
        PopulateDateTimeFrames()
        System.Windows.Controls.Panel.SetZIndex(Me.SymbolLabel, 0)

        ' Each setup step has its own Try, so a failure in one step does not skip the steps after
        ' it.
        Try
            Me.MainChartPrice.Children.Add(Me.CursorCoordinateGraph1)
        Catch ex As Exception
        End Try

        Try
            Me.MainChartTechnical.Children.Add(Me.CursorCoordinateGraph3)
        Catch ex As Exception
        End Try

        Try
            Me.MainChartVolume.Children.Add(Me.CursorCoordinateGraph2)
        Catch ex As Exception
        End Try

        Try
            Me.MainChartPrice.Children.RemoveAll(GetType(Microsoft.Research.DynamicDataDisplay.Legend))
        Catch ex As Exception
        End Try

        Try
            Me.MainChartVolume.Children.RemoveAll(GetType(Microsoft.Research.DynamicDataDisplay.Legend))
        Catch ex As Exception
        End Try

        Try
            Me.MainChartTechnical.Children.RemoveAll(GetType(Microsoft.Research.DynamicDataDisplay.Legend))
        Catch ex As Exception
        End Try

        Try
            ' Cursor Y readout shows two to five decimals: 3.1 gives "3.10" and 1.234567 gives
            ' "1.23457".
            Me.CursorCoordinateGraph1.YTextMapping = Function(y As Double) String.Format("{0:0.00###}", y)
        Catch ex As Exception
        End Try

        Try
            ' All three plotters format X through TimestampToString, which converts with
            ' XAxisPrice, so every readout uses the price axis conversion.
            Me.CursorCoordinateGraph1.XTextMapping = Function(x As Double) Me.TimestampToString(x)
        Catch ex As Exception
        End Try

        Try
            Me.CursorCoordinateGraph2.XTextMapping = Function(x As Double) Me.TimestampToString(x)
        Catch ex As Exception
        End Try

        Try
            Me.CursorCoordinateGraph3.XTextMapping = Function(x As Double) Me.TimestampToString(x)
        Catch ex As Exception
        End Try
        ' Subscribes all three viewports to one handler, so changing the visible area in any
        ' plotter re-syncs the others.
        SyncChartsEvent(Me.MainChartVolume, True)
        SyncChartsEvent(Me.MainChartPrice, True)
        SyncChartsEvent(Me.MainChartTechnical, True)
    End Sub

    Private Sub OrdersShowProfitIndicator_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OrdersShowProfitIndicator.Checked, OrdersShowProfitIndicator.Unchecked
        ' Both Checked and Unchecked are handled here, and the current state is copied to Charts.
        Charts.ShowProfitIndicatorOrders = OrdersShowProfitIndicator.IsChecked.Value
    End Sub

    Private Sub OrdersShowBuySells_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OrdersShowBuySells.Checked, OrdersShowBuySells.Unchecked
        Charts.ShowBuySellsOrders = OrdersShowBuySells.IsChecked.Value
    End Sub

    Private Sub RefreshChartButton()
        ' Calls Charts.RefreshChart, not the local RefreshChart overload below.
        Charts.RefreshChart()
    End Sub

    ''' <summary>
    ''' Redraws the chart from its data; with new data the indicators are computed again and the
    ''' view is fitted to the bars.
    ''' </summary>
    Private Sub RefreshChart(Optional useNewData As Boolean = False)
        If useNewData Then
            DrawNewChart()
        Else
            DrawChart(False)
        End If
        ' The menu label is refreshed on both paths, since the span, interval or chart type may
        ' have changed.
        UpdateChartMenuLabelText()
    End Sub

    ''' <summary>
    ''' A custom day not yet chosen is today's session.
    ''' </summary>
    Private Sub PopulateCustomDateTime()
        ' An unset Date equals the default DateTime, which is what these checks detect; the
        ' defaults come from IntraDayStartTime and IntraDayEndTime.
        If _CustomDayDateStart = Nothing Then _CustomDayDateStart = IntraDayStartTime()
        If _CustomDayDateEnd = Nothing Then _CustomDayDateEnd = IntraDayEndTime()
        UpdateCustomDayMenuText()
    End Sub

    ''' <summary>
    ''' Builds the chart menu (time spans, intervals, chart types ...) and shows the current choice.
    ''' </summary>
    Private Sub PopulateDateTimeFrames()
        LoadChartMenu()
        UpdateChartMenuLabelText()
    End Sub

    ''' <summary>
    ''' The date of a place on the date axis: date and time for intraday bars, the date otherwise.
    ''' </summary>
    Private Function TimestampToString(x As Double) As String
        ' "g" gives the culture's short date plus short time for intraday requests; other requests
        ' show only the short date.
        Dim d As Date = XAxisPrice.ConvertFromDouble(x)
        Return If(Charts.IsIntradayRequest, d.ToString("g"), d.ToShortDateString)
    End Function

    Private Function GetDisplayName(ByVal q As Abstracts.Quote) As String
        ' Options show their option display name; every other quote shows its symbol.
        If q.IsOption Then Return q.GetOptionDisplayName Else Return q.symbol
    End Function


#Region "Custom Day"
    ''' <summary>
    ''' Stretches the range from the session start of s to the session end of e, pushes it into
    ''' Charts, switches the time span to Custom_Day, raises OnChartTimeSpanChange and updates the
    ''' labels. It does not redraw the chart itself.
    ''' </summary>
    Public Sub SetCustomDayDate(ByVal s As DateTime, ByVal e As DateTime)
        _CustomDayDateStart = IntraDayStartTime(s)
        _CustomDayDateEnd = IntraDayEndTime(e)
        Charts.StartTime = _CustomDayDateStart
        Charts.EndTime = _CustomDayDateEnd
        Charts.Time_Span = Data.HistQuoteDataBaseRequest.EnumBarTimeSpan.Custom_Day
        RaiseEvent OnChartTimeSpanChange(Charts.Time_Span)
        UpdateCustomDayMenuText()
        UpdateChartMenuLabelText()
    End Sub


    Private Sub _CustomDayCalendar_SelectedDatesChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles _CustomDayCalendar.SelectedDatesChanged
        ' The calendar gives one date, so start and end are the same day, which makes a
        ' one-session range.
        SetCustomDayDate(_CustomDayCalendar.SelectedDate.Value, _CustomDayCalendar.SelectedDate.Value)
    End Sub

    Public Function GetCustomDayTitle() As String
        ' Only the start date appears in the title, even when the range spans several days.
        Return String.Format("Custom ( {0} )", _CustomDayDateStart.ToShortDateString)
    End Function

    Private Sub UpdateCustomDayMenuText()
        ' In custom-day mode the menu item shows the chosen date and the calendar scrolls to it;
        ' in any other mode the item reads a fixed "Custom Day".
        If Charts.Time_Span = Data.HistQuoteDataBaseRequest.EnumBarTimeSpan.Custom_Day Then
            If Not TmniCustomDay Is Nothing Then TmniCustomDay.Content = GetCustomDayTitle()
            If Not CustomDayCalendar Is Nothing Then
                CustomDayCalendar.DisplayDate = _CustomDayDateStart
            End If
        Else
            If Not TmniCustomDay Is Nothing Then TmniCustomDay.Content = "Custom Day"
        End If
    End Sub

#End Region

    Private Sub UpdateChartMenuLabelText()
        Dim s As String
        If Charts.Time_Span = Data.HistQuoteDataBaseRequest.EnumBarTimeSpan.Custom_Day Then
            s = GetCustomDayTitle()
        Else
            ' Enum names have underscores replaced by spaces before UIHelper.WordToTitleCase is
            ' applied.
            s = UIHelper.WordToTitleCase(Charts.Time_Span.ToString.Replace("_", " "))
        End If
        ' The label reads "time span, interval, chart type", each formatted the same way.
        Me.ChartMenuLabelText.Text = s & ", " & UIHelper.WordToTitleCase(Charts.Interval.ToString.Replace("_", " ")) & ", " & UIHelper.WordToTitleCase(Me.Charts.MainChartType.ToString.Replace("_", " "))
    End Sub

    ''' <summary>
    ''' True attaches and False detaches the shared Viewport_PropertyChanged handler. Errors, for
    ''' example from a plotter without a viewport, are ignored.
    ''' </summary>
    Private Sub SyncChartsEvent(ByVal A As Microsoft.Research.DynamicDataDisplay.ChartPlotter, ByVal b As Boolean)
        Try
            If b Then
                AddHandler A.Viewport.PropertyChanged, AddressOf Viewport_PropertyChanged
            Else
                RemoveHandler A.Viewport.PropertyChanged, AddressOf Viewport_PropertyChanged
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' correct syncing bug when vol or technical gets zoomed when resizing
    Private Sub Viewport_PropertyChanged(sender As Object, e As Microsoft.Research.DynamicDataDisplay.ExtendedPropertyChangedEventArgs)
        ' Only changes to the visible rectangle trigger syncing. The sender's plotter, found
        ' through a late-bound call, is synced into all three plotters, including its own.
        If e.PropertyName = "Visible" Then
            syncCharts(sender.plotter, MainChartVolume)
            syncCharts(sender.plotter, MainChartPrice)
            syncCharts(sender.plotter, MainChartTechnical)
        End If
    End Sub

    Private Sub ChartRefresh_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        RefreshChartButton()
    End Sub

    ''' <summary>
    ''' Toggles one indicator by the ID stored in the checkbox Tag. It shows or hides matching
    ''' price-plotter children, then sets Visible on the first strategy item with that GUID.
    ''' </summary>
    Private Sub IndicatorChecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim cb As CheckBox = CType(sender, CheckBox)

        Dim ID As Object = cb.Tag
        ' Price-plotter children are matched by a DataContext string equal to the ID. Hidden, not
        ' Collapsed, is used for unchecked rows, so hidden elements keep their layout space.
        MainChartPrice.Children.Where(Function(T) CStr(T.DataContext) = ID).ToList.ForEach(Sub(T) CType(T, FrameworkElement).Visibility = If(cb.IsChecked, Visibility.Visible, Visibility.Hidden))

        ' The lists are searched in a fixed order: patterns, signals, technicals, then price
        ' levels. Only the first match is updated.
        Dim AI = StrategyPatterns.FirstOrDefault(Function(T) T.ItemGUID = ID)
        If AI Is Nothing Then AI = StrategySignals.FirstOrDefault(Function(T) T.ItemGUID = ID)
        If AI Is Nothing Then AI = StrategyTechnicals.FirstOrDefault(Function(T) T.ItemGUID = ID)
        If AI Is Nothing Then AI = StrategyPriceLevels.FirstOrDefault(Function(T) T.ItemGUID = ID)
        If Not AI Is Nothing Then
            AI.Visible = cb.IsChecked.Value
        End If
    End Sub

#Region "Save/Export"
    ''' <summary>
    ''' The order of this list defines FilterIndex in SaveExportData: 1 is the chart layout, 2 the
    ''' market-condition file, 3 Excel, 4 CSV, 5 tab-delimited, and 6 onward one image entry per
    ''' EnumImageType name.
    ''' </summary>
    Public Function GetSaveDialogFilter() As List(Of DialogFilter) Implements Interfaces.IExportMulitpleTypes.GetSaveDialogFilter
        Dim dds As New List(Of DialogFilter)
        dds.Add(New DialogFilter("*.ids_GSChart", "garleDor Chart Layout"))
        Dim mc As New MarketCondition
        ' Only the first filter MarketCondition offers is used, which keeps the market-condition
        ' file at index 2.
        dds.Add(mc.GetSaveDialogFilter.FirstOrDefault)
        dds.Add(New DialogFilter("*.xls", "Historical Data to Microsoft Excel"))
        dds.Add(New DialogFilter("*.csv", "Historical Data to comma delimitted CSV"))
        dds.Add(New DialogFilter("*.csv", "Historical Data to TAB delimitted CSV"))
        System.Enum.GetNames(Tools.ToolSet.EnumImageType.JPG.GetType).ToList.ForEach(Sub(T)
                                                                                         dds.Add(New DialogFilter("*." & T, "*." & T & " Image"))
                                                                                     End Sub)
        Return dds
    End Function

    ''' <summary>
    ''' Cases 1 and 2 show their own messages and return directly, so they skip the "open the file?"
    ''' prompt. A failure in either falls through with Success False and returns False, and case 2
    ''' with no conditions also returns False.
    ''' </summary>
    Public Function SaveExportData(ByVal Path As String, ByVal FilterIndex As Integer) As Boolean Implements Interfaces.IExportMulitpleTypes.SaveExportData
        Dim Success As Boolean
        Select Case FilterIndex
            Case 1
                Try
                    System.IO.File.WriteAllText(Path, Save.ToString)
                    MessageBox.Show("Export Complete!")
                    Return True
                Catch ex As Exception
                    MessageBox.Show("Export Failed!")
                    Exit Select
                End Try

            Case 2
                Dim mc As MarketCondition = GetMarketConditionsInput()
                If mc.HasConditions Then
                    Try
                        ' Any existing file at the path is removed before the conditions are
                        ' written.
                        If System.IO.File.Exists(Path) Then System.IO.File.Delete(Path)
                        System.IO.File.WriteAllText(Path, mc.Save.ToString)
                        MessageBox.Show("Export Complete!")
                        Return True
                    Catch ex As Exception
                        MessageBox.Show("Export Failed!")
                        Exit Select
                    End Try
                Else
                    MessageBox.Show("There are no signals or patterns to save.")
                End If
            Case 3
                Dim ds As DataSet = GetOHLCDataSet()
                Tools.Export.ExportData(ds, Path, Tools.Export.ExportFormats.Excel)
                ' Cases 3 to 5 count as success once ExportData returns without throwing.
                Success = True
            Case 4
                Dim ds As DataSet = GetOHLCDataSet()
                Tools.Export.ExportData(ds, Path, Tools.Export.ExportFormats.Csv)
                Success = True
            Case 5
                Dim ds As DataSet = GetOHLCDataSet()
                Tools.Export.ExportData(ds, Path, Tools.Export.ExportFormats.TabDelimited)
                Success = True
            Case Else
                ' The image type comes from the file extension, parsed without regard to case:
                ' "chart.jpg" gives ".jpg", then "jpg", then EnumImageType.JPG.
                If Tools.ToolSet.SaveToImage(Me, Path, [Enum].Parse(Tools.ToolSet.EnumImageType.JPG.GetType, Path.Substring(Path.LastIndexOf(".")).Replace(".", ""), True)) Then
                    Success = True
                Else
                    MessageBox.Show("Export Failed!")
                End If
        End Select

        If Success Then
            ' On success the user may open the file, and Process.Start hands the path to the
            ' application registered for its type.
            If MessageBox.Show("Export Complete!" & vbNewLine & vbNewLine & "Do you want to open the file?", "Export", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                Call Process.Start(Path)
            End If
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds a single table with Date, Open, High, Low and Close columns, and each data point
    ''' fills its own row through WriteToRow. ChartData must already be set.
    ''' </summary>
    Private Function GetOHLCDataSet() As DataSet
        Dim ds As New DataSet
        Dim dt As New DataTable("Chart OHLC Data")
        dt.Columns.Add("Date")
        dt.Columns.Add("Open")
        dt.Columns.Add("High")
        dt.Columns.Add("Low")
        dt.Columns.Add("Close")
        For Each m In ChartData.Data
            Dim dr As DataRow = dt.NewRow
            m.WriteToRow(dr)
            dt.Rows.Add(dr)
        Next
        ds.Tables.Add(dt)
        Return ds
    End Function

    Private Function DoesUserWantToRestoreSavedIndicators() As Boolean
        ' Only a recorded Yes returns True.
        Return Me.RestoreSavedIndicators = MessageBoxResult.Yes
    End Function

#End Region

    Private Sub ioLoadChartsOnFile_ContextMenuOpening(ByVal sender As System.Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles ioLoadChartsOnFile.ContextMenuOpening

    End Sub

    ''' <summary>
    ''' Rebuilds the saved-layout list each time the submenu opens, but only when saved layouts
    ''' exist; otherwise the previous entries stay.
    ''' </summary>
    Private Sub ioLoadChartsOnFile_SubmenuOpened(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ioLoadChartsOnFile.SubmenuOpened
        Dim AllLayouts = GetMaster.Applications.Data.GetChartPathsinUserSavedConfigurations
        If AllLayouts.Any Then
            ' Removes every item after the first, so repeated openings do not duplicate entries.
            While ioLoadChartsOnFile.Items.Count >= 2
                ioLoadChartsOnFile.Items.RemoveAt(1)
            End While
            ioLoadChartsOnFile.Items.Add(New Separator())
            For Each s In AllLayouts
                Dim fi As New IO.FileInfo(s)
                Dim mi As New MenuItemExtended()
                ' The menu text is the file name without its extension: "Daily.ids_GSChart"
                ' becomes "Daily".
                mi.Content = fi.Name.Substring(0, fi.Name.Length - fi.Extension.Length)

                ' The Tag marks the item as coming from this saved-layout menu.
                mi.Tag = "ioLoadChartsOnFile"
                Call ioLoadChartsOnFile.Add(mi)
            Next
        End If
    End Sub

End Class
