' Builds and drives the chart's trigger menu. Submenus for chart type, time period and interval
' are filled from enum values, and each item carries a Tag of the form "Kind.Value". One click
' handler splits that tag on the dot to decide what to do, writes the chosen value into Charts,
' raises the matching change event and finally has Charts normalize interval and time span. Before
' the menu opens, CheckTriggerMenuSelection re-reads the same tags to tick the current choices.
' Other members forward order, visibility, styling and subscription settings to Charts and the
' chart parts.
#Region "Imports"

Imports System.ComponentModel
Imports garleDor.Data
Imports garleDor.Interfaces
Imports garleDor.Abstracts
Imports garleDor.Core
Imports garleDor.Core.Interfaces
Imports garleDor.Tools
Imports System.Windows
Imports System.Windows.Controls

#End Region ' Imports 

Partial Public Class GSChart
    Inherits UserControl
    Implements IExportMulitpleTypes, ILayout, INotifyPropertyChanged, ISubscribe, IDisposable

#Region "Fields/Properties"
    ''' <summary>
    ''' Master
    ''' </summary>
    Private ReadOnly Property Master() As MasterApplication
        Get
            ' Resolved from MasterHolder on first use and cached in _Master, so later reads skip
            ' the lookup.
            If _Master Is Nothing Then
                _Master = MasterHolder.GetMaster
            End If
            Return _Master
        End Get
    End Property


    ''' <summary>
    ''' With SkipSpearator True, separators keep their current visibility and only the other root
    ''' items change.
    ''' </summary>
    Public Sub ShowHideAllRootMenu(ByVal v As Visibility, ByVal SkipSpearator As Boolean)

        For Each itm In TriggerMenu.Items
            If SkipSpearator AndAlso TypeOf itm Is Separator Then Continue For
            itm.Visibility = v
        Next

    End Sub

    ''' <summary>
    ''' An index outside the item list, or an item that is not a Control, throws inside the Try and
    ''' is ignored, leaving the menu unchanged. Indexes follow the build order in LoadChartMenu.
    ''' </summary>
    Public Sub ShowHideRootMenuByIndex(ByVal e As Integer, ByVal v As Visibility)

        Try

            If Not TriggerMenu.Items(e) Is Nothing Then
                CType(TriggerMenu.Items(e), Control).Visibility = v
            End If

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' It is attached to the root and filled only when SupportsOrderMenu is True at build time.
    ''' </summary>
    Protected MenuOrders As New MenuItemExtended


#Region "Orders"
    ''' <summary>
    ''' Read only while LoadChartMenu first builds the menu; that builder exits once items exist, so
    ''' changing this later does not add or remove the Orders submenu.
    ''' </summary>
    Public Property SupportsOrderMenu As Boolean

    ''' <summary>
    ''' Orders Filters for chart points
    ''' </summary>
    Public Property AutoLoadOrderOverlaysWithTehcnicals As Boolean

    Public Property SelectedAccount() As AccountBase
        Get
            Return _SelectedAccount
        End Get
        Set(ByVal value As AccountBase)
            _SelectedAccount = value
            ' Orders are not reloaded while Charts reports loading, so setting the account during
            ' a layout load does not trigger a reload.
            If Not IsLoading Then LoadAccountOrders()
        End Set
    End Property

    Public Property ShowBuySellsOrders() As Boolean
        Get
            Return Me.Charts.ShowBuySellsOrders
        End Get
        Set(ByVal value As Boolean)
            Me.Charts.ShowBuySellsOrders = value
        End Set
    End Property

    Public Property ShowProfitIndicatorOrders() As Boolean
        Get
            Return Me.Charts.ShowProfitIndicatorOrders
        End Get
        Set(ByVal value As Boolean)
            Me.Charts.ShowProfitIndicatorOrders = value
        End Set
    End Property

    Friend Property IsLoading() As Boolean
        Get
            Return Charts.IsLoading
        End Get
        Set(ByVal value As Boolean)
            Charts.IsLoading = value
        End Set
    End Property

#End Region ' Orders Support

    Private Sub TriggerMenu_OnItemClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles TriggerMenu.OnItemClick

        ' For example "EnumBarInterval.5" splits into {"EnumBarInterval", "5"}. Tags without a
        ' dot, such as "Print", give a one-element array; only the enum cases read index 1.
        Dim tagParts() As String = CType(sender, MenuItemExtended).Tag.ToString.Split(New Char() {"."c})
        Dim tagType As String = tagParts(0)

        Select Case tagType
            Case "EnumBarTimeSpan"

                ' The numeric half of the tag is cast back to the enum, so "EnumBarTimeSpan.3"
                ' sets the member whose value is 3, and the event then reports it.
                Charts.Time_Span = CType(CInt(tagParts(1)), HistQuoteDataBaseRequest.EnumBarTimeSpan)
                RaiseEvent OnChartTimeSpanChange(Charts.Time_Span)

            Case "EnumChartTypes"

                Charts.MainChartType = CType(CInt(tagParts(1)), HistQuoteDataBaseRequest.EnumChartTypes)
                RaiseEvent OnChartTypeChange(Charts.MainChartType)

            Case "EnumBarInterval"
                Charts.Interval = CType(CInt(tagParts(1)), HistQuoteDataBaseRequest.EnumBarInterval)
                RaiseEvent OnChartIntervalChange(Charts.Interval)

            Case "ioLoadChartsOnFile"
                ' The file name is the clicked item's Content with ".ids_GSChart" appended;
                ' LoadLayoutFromFile adds the config folder in front of it.
                Dim _folderName As String = CStr(CType(sender, MenuItemExtended).Content & ".ids_GSChart")
                LoadLayoutFromFile(_folderName)

            Case "LoadAs"
                Dim e1 As XElement = Master.Applications.IO.ImportXML(ToolSet.DialogFilterFromObject(Me))
                ' A cancelled or failed import gives Nothing, and the current layout is then kept.
                If Not e1 Is Nothing Then LoadLayout(e1)

            Case "SaveAs"
                Master.Applications.IO.Export(Me, False)

            Case "MenuCommands"
                ' The status stays dialog-open while the window is shown and is reset to Not_Busy
                ' below, however the dialog closes.
                CurrentWorkStatus = EnumChartWorkStatus.DiaologOpen
                Dim frmChartConfigurationWindow As New ChartConfigurationWindow
                With frmChartConfigurationWindow
                    .MinWidth = 650
                    .MinHeight = 500
                    .WindowStyle = WindowStyle.ToolWindow
                    .Form.Master = MasterHolder.GetMaster
                    .ResizeMode = ResizeMode.CanResizeWithGrip
                    .Form.CombineSignals = _CombineSignals
                    .Form.UseChartInterval = _UseChartInterval
                    .Form.LastPositionOptionSelected = _LastPositionOptionSelected

                Try
                    ' strCHBounds holds "Width,Height,Top,Left" from the previous use of this
                    ' dialog, so "650,500,100,200" restores a 650 by 500 window at top 100, left
                    ' 200. An unset or empty value centres the window on its owner. A malformed
                    ' part throws inside the Try, and the window keeps whatever bounds were set
                    ' before that part.
                    If strCHBounds <> Nothing Then
                        .Width = CDbl(strCHBounds.Split(CChar(","))(0))
                        .Height = CDbl(strCHBounds.Split(CChar(","))(1))
                        .Top = CDbl(strCHBounds.Split(CChar(","))(2))
                        .Left = CDbl(strCHBounds.Split(CChar(","))(3))
                    Else
                        .WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
                    End If

                Catch

                End Try

                End With


                ' The window's strategy lists are filled from the chart's current lists, so the
                ' dialog opens showing the active selections.
                LoadStrategy(frmChartConfigurationWindow.Form.StrategyPatterns, StrategyPatterns)
                LoadStrategy(frmChartConfigurationWindow.Form.StrategySignals, StrategySignals)
                LoadStrategy(frmChartConfigurationWindow.Form.StrategyTechnicals, StrategyTechnicals)
                LoadStrategy(frmChartConfigurationWindow.Form.StrategyPriceLevels, StrategyPriceLevels)

                ' Only an accepted dialog changes the chart. The steps run in a fixed order: clear
                ' the technical data, read the new options from the window, reload the technical
                ' data, then notify listeners.
                If frmChartConfigurationWindow.ShowDialog Then
                    CurrentWorkStatus = EnumChartWorkStatus.Not_Busy

                    ClearTechnicalData()
                    ReadChartOptions(frmChartConfigurationWindow)
                    LoadTechnicalData()
                    RaiseEvent OnIndicatorsChanged()
                End If

                CurrentWorkStatus = EnumChartWorkStatus.Not_Busy

                ' Size and position are saved whether or not the dialog was accepted, in the
                ' format parsed above.
                strCHBounds = CStr(frmChartConfigurationWindow.Width) & "," & CStr(frmChartConfigurationWindow.Height) & "," & CStr(frmChartConfigurationWindow.Top) & "," & CStr(frmChartConfigurationWindow.Left)

                frmChartConfigurationWindow.Dispose()
                frmChartConfigurationWindow = Nothing

            Case "RefreshChart"
                RefreshChart()

            Case "Print"
                PrintElements()


        End Select

        ' This runs after every click, including tags that match no case.
        Charts.NormalizeIntervalAndTimeSpan()

    End Sub

    Private Sub LoadLayoutFromFile(ByVal fileName As String)

        Dim filePath As String = Master.Applications.IO.GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.Config) & fileName
        ' The first child node of the loaded document is taken as the layout root. An empty
        ' document gives Nothing and nothing is loaded, while a first node that is not an element
        ' fails the cast.
        Dim layout As XElement = CType(Master.Applications.IO.loadXML(filePath).FirstNode, XElement)
        If layout IsNot Nothing Then LoadLayout(layout)

    End Sub

#Region "Print / Image Save"

    Private Sub SaveChartAsImage()

        Dim myDialogFilter As String
        Dim dlgSave As New Forms.SaveFileDialog
        myDialogFilter = Nothing

        ' Builds one filter entry per image type name; the jpg member, for example, gives
        ' "JPG(*.jpg)|*.jpg". Because myDialogFilter starts as Nothing, only the entries after the
        ' first get a leading "|".
        System.Enum.GetNames(ToolSet.EnumImageType.jpg.GetType).ToList.ForEach(Sub(nextImagetype)
                                                                             myDialogFilter &= If(myDialogFilter Is Nothing, "", "|") & nextImagetype.ToUpper & "(*." & LCase(nextImagetype) & ")|*." & LCase(nextImagetype)
                                                                         End Sub)
        dlgSave.Filter = myDialogFilter

        ' The format comes from the file's extension: the text after the last dot is parsed as an
        ' EnumImageType name, so "chart.jpg" yields EnumImageType.jpg. Enum.Parse is
        ' case-sensitive here, so the extension must match a member name exactly.
        If dlgSave.ShowDialog = Forms.DialogResult.OK Then ToolSet.SaveToImage(Me, dlgSave.FileName, CType(System.Enum.Parse(ToolSet.EnumImageType.jpg.GetType, dlgSave.FileName.Substring(dlgSave.FileName.LastIndexOf(".")).Replace(".", "")), ToolSet.EnumImageType))

        dlgSave.Dispose()
        dlgSave = Nothing

    End Sub

    Private Sub PrintElements()

        Dim dlg As New PrintDialog

        If dlg.ShowDialog Then

            ' Measuring and arranging at the current actual size gives the control a layout at
            ' origin 0,0 before PrintVisual renders it.
            MyBase.Measure(New Size(Me.ActualWidth, Me.ActualHeight))
            MyBase.Arrange(New Rect(New Point(0, 0), MyBase.DesiredSize))
            dlg.PrintVisual(Me, "garleDor Chart")
        End If

        dlg = Nothing

    End Sub

    Private WithEvents PrintDoc As System.Drawing.Printing.PrintDocument

    Private Sub ChartMenuLabel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Marking the event handled stops the mouse-down from bubbling to parent elements.
        e.Handled = True
    End Sub

#End Region ' Print / Image Save

#Region "Menu"


    ''' <summary>
    ''' Only the direct children of parentMenu are visited. Each MenuItemExtended child needs a tag
    ''' whose second dot-separated part is an integer. The child matching selectedIndex is checked
    ''' and all others are unchecked, so Interval 5 checks "EnumBarInterval.5".
    ''' </summary>
    Private Sub CheckAllMainMenu_Recur(ByVal parentMenu As MenuItemExtended, ByVal selectedIndex As Integer)

        For Each _MenuItem As Object In parentMenu.Items
            If TypeOf _MenuItem Is MenuItemExtended Then
                Dim _Index1 = CInt(_MenuItem.Tag.ToString.Split(New Char() {"."c})(1))
                CType(_MenuItem, MenuItemExtended).IsChecked = _Index1 = selectedIndex
            End If
        Next

    End Sub

    Private Sub CheckTriggerMenuSelection()

        ' Each current Charts value is cast to Integer to compare with the numbers written into
        ' the tags when the menus were built.
        CheckAllMainMenu_Recur(SetChartTimeSpanMenu, CInt(Charts.Time_Span))
        CheckAllMainMenu_Recur(SetChartTypeMenu, CInt(Charts.MainChartType))
        CheckAllMainMenu_Recur(SetChartIntervalMenu, CInt(Charts.Interval))

        UpdateCustomDayMenuText()

    End Sub

    Private Sub ChartMenuLabel_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        CheckTriggerMenuSelection()

        ' The menu is re-anchored to whichever label was clicked, after its check marks have been
        ' synced with the chart state.
        If Not TriggerMenu.PlacementTarget Is sender Then
            TriggerMenu.PlacementTarget = CType(sender, UIElement)
        End If

        TriggerMenu.IsOpen = True

    End Sub

    Protected SetChartTimeSpanMenu As New MenuItemExtended
    Protected SetChartTypeMenu As New MenuItemExtended
    Protected SetChartIntervalMenu As New MenuItemExtended

    ''' <summary>
    ''' Loads main chart menu and submenus
    ''' </summary>
    Private Sub LoadChartMenu()
        LoadChartMenu(TriggerMenu)
        ' Raised on every call, even when the builder returned early because the menu already had
        ' items.
        RaiseEvent OnLoadChartMenus()
    End Sub

    Private Sub LoadChartMenu(ByVal menu As MenuExtended)

        ' This guard makes the menu build only once.
        If menu.Items.Count > 0 Then Exit Sub

        'Sub menu Orders
        MenuOrders.Content = "Orders"
        SetChartTypeMenu.Content = "Chart Types"
        SetChartTimeSpanMenu.Content = "Time Periods"
        SetChartIntervalMenu.Content = "Intervals"
        MenuPrintChart.Content = "Print Chart"
        MenuPrintChart.Tag = "Print"
        MenuSaveImage.Content = "Save Chart As ..."
        MenuSaveImage.Tag = "SaveAs"
        MenuOnDiskChart.Content = "Chart On Disk ..."
        MenuOnDiskChart.Tag = "LoadAs"
        ioLoadChartsOnFile.Content = "Load Charts..."
        ioLoadChartsOnFile.Tag = "ioLoadChartsOnFile"
        MenuRefreshChart.Content = "Refresh Chart"
        MenuRefreshChart.Tag = "RefreshChart"

        ' Root order fixes the indexes used by ShowHideRootMenuByIndex: types 0, time periods 1,
        ' intervals 2, separator 3. Orders takes index 4 only when supported, which shifts every
        ' later index by one.
        menu.Add(SetChartTypeMenu)
        menu.Add(SetChartTimeSpanMenu)
        menu.Add(SetChartIntervalMenu)
        menu.AddSeparator()

        If Me.SupportsOrderMenu Then
            menu.Add(MenuOrders)
            LoadOrderMenu(MenuOrders)
        End If

        LoadChartTypeMenu(SetChartTypeMenu)
        LoadChartIntervalMenu(SetChartIntervalMenu)
        LoadChartTimeSpanMenu(SetChartTimeSpanMenu)

        menu.Add(UIHelper.GetListBoxItemByEnum(MenuCommands.Indicators))
        ' The item just added is the last one, and its tag "MenuCommands.1" routes a click to the
        ' configuration dialog branch.
        CType(menu.Items.Item(menu.Items.Count - 1), MenuItemExtended).Tag = "MenuCommands." & CStr(1)

        menu.AddSeparator()
        menu.Add(ioLoadChartsOnFile)
        ' The "LoadAs" item is nested inside "Load Charts..." instead of sitting at the root.
        ioLoadChartsOnFile.Add(MenuOnDiskChart)

        menu.Add(MenuSaveImage)
        menu.AddSeparator()
        menu.Add(MenuRefreshChart)
        ' Last, so the root indexes that hosts hide by (BackTestingStatus.FixMenus) stay as they are.
        menu.Add(MenuPrintChart)

    End Sub


#Region "Configuration"

    ''' <summary>
    ''' Objeto que contiene la configuracion de colores y demas elementos del chart
    ''' </summary>
    <System.ComponentModel.Bindable(True)> Public Property Config() As ChartViewConfiguration
        Get
            Return Charts.Configuration
        End Get
        Set(ByVal value As ChartViewConfiguration)
            Charts.Configuration = value
        End Set
    End Property

#End Region ' Configuration

    ''' <summary>
    ''' Copies the candle and volume colors from Config, then freezes each brush where possible. A
    ''' frozen WPF Freezable can no longer be modified, and the CanFreeze checks avoid the exception
    ''' Freeze throws on brushes that cannot be frozen.
    ''' </summary>
    Private Sub LoadDefaultFillStrokeStyles()

        ' Candles Colors
        With CandleStickPointMarker1
            .BlackCandleFill = Config.CandleDownColor
            .BlackCandleStroke = Config.CandleDownColor
            .WhiteCandleFill = Config.CandleUpColor
            .WhiteCandleStroke = Config.CandleUpColor
        End With

        If CandleStickPointMarker1.BlackCandleFill.CanFreeze Then
            CandleStickPointMarker1.BlackCandleFill.Freeze()
        End If

        If CandleStickPointMarker1.BlackCandleStroke.CanFreeze Then
            CandleStickPointMarker1.BlackCandleStroke.Freeze()
        End If

        If CandleStickPointMarker1.WhiteCandleFill.CanFreeze Then
            CandleStickPointMarker1.WhiteCandleFill.Freeze()
        End If

        If CandleStickPointMarker1.WhiteCandleStroke.CanFreeze Then
            CandleStickPointMarker1.WhiteCandleStroke.Freeze()
        End If

        ' Volume Color
        With VolumeChart
            .Fill = Config.VolumeBarColor
            .Stroke = Nothing
        End With

        If VolumeChart.Fill.CanFreeze Then
            VolumeChart.Fill.Freeze()
        End If

    End Sub

#Region "Visibility Chart"

    Public Property VolumeChartVisible() As Visibility
        Get
            Return MainChartVolume.Visibility
        End Get
        Set(ByVal value As Visibility)
            Me.MainChartVolume.Visibility = value
            ' The panel's row and its splitter row are updated together, each given a 1* height
            ' and a 0 height to choose between for the visibility value.
            Me.RowMainChartVolume.ShowHideRowDefinition(value, New GridLength(1, GridUnitType.Star), New GridLength(0))
            Me.RowSplitterMainChartVolume.ShowHideRowDefinition(value, New GridLength(1, GridUnitType.Star), New GridLength(0))
        End Set
    End Property
    Public Property TechnicalChartVisible() As Visibility
        Get
            Return MainChartTechnical.Visibility
        End Get
        Set(ByVal value As Visibility)
            Me.MainChartTechnical.Visibility = value
            Me.RowMainChartTechnical.ShowHideRowDefinition(value, New GridLength(1, GridUnitType.Star), New GridLength(0))
            Me.RowSplitterMainChartTechnical.ShowHideRowDefinition(value, New GridLength(1, GridUnitType.Star), New GridLength(0))
        End Set
    End Property
#End Region 'Visibility 

    Public Property ItemGUID As String Implements ISubscribe.ItemGUID
        Get
            ' The ISubscribe identity is the data owner key held by Charts.
            Return Me.Charts.DataOwnerKey
        End Get
        Set(value As String)
            Me.Charts.DataOwnerKey = value
        End Set
    End Property

    Public Event OnIndicatorsChanged As OnIndicatorsChangedEventHandler

#End Region ' Menu


#Region "Properties News and Forward filter"

    Private Property _CustomDayDateStart() As Date

    Private Property _CustomDayDateEnd() As Date

    Private WithEvents _CustomDayCalendar As Calendar
    Private ReadOnly Property CustomDayCalendar() As Calendar
        Get
            ' The calendar is created once, but every read resets its range to the twenty years
            ' ending now.
            If _CustomDayCalendar Is Nothing Then
                _CustomDayCalendar = New Calendar
            End If
            _CustomDayCalendar.DisplayDateStart = Now.AddYears(-20)
            _CustomDayCalendar.DisplayDateEnd = Now
            Return _CustomDayCalendar
        End Get
    End Property

#End Region ' Properties Custom day                    

    Private Sub LoadChartTimeSpanMenu(ByVal menu As MenuItemExtended)

        For Each _EnumItem In [Enum].GetValues(GetType(HistQuoteDataBaseRequest.EnumBarTimeSpan))

            menu.Add(UIHelper.GetListBoxItemByEnum(_EnumItem))
            CType(menu.Items.Item(menu.Items.Count - 1), MenuItemExtended).Tag = "EnumBarTimeSpan." & CStr(CInt(_EnumItem))

        Next

        ' The last time-span item becomes the custom-day entry and gets a child holding the
        ' calendar. The child's "NOTHING.Nothing" tag matches no click case and its second part is
        ' not numeric, so it must stay out of the direct children that CheckAllMainMenu_Recur
        ' parses.
        TmniCustomDay = CType(menu.Items.Item(menu.Items.Count - 1), MenuItemExtended)
        TmniCustomDay.Add(New MenuItemExtended())
        With TmniCustomDay.Items.Item(TmniCustomDay.Items.Count - 1)
            .Content = CustomDayCalendar
            .Tag = "NOTHING.Nothing"
        End With

    End Sub

#Region "Orders Visibility Options"

    Private TmniCustomDay As MenuItemExtended

    Private MenuPrintChart As New MenuItemExtended
    Private MenuSaveImage As New MenuItemExtended
    Private MenuOnDiskChart As New MenuItemExtended
    Private MenuRefreshChart As New MenuItemExtended

#End Region ' Transaction

#Region "Chart Menu"

    Private Sub LoadOrderMenu(ByVal menu As MenuItemExtended)
        OrdersShowBuySells.Content = "Show Entry & Exit Points"
        OrdersShowProfitIndicator.Content = "Show Profit Studies"

        ' Check marks start from the Charts flags at build time; each item is then wrapped in a
        ' new MenuItemExtended before it is added.
        OrdersShowBuySells.IsChecked = Charts.ShowBuySellsOrders
        OrdersShowProfitIndicator.IsChecked = Charts.ShowProfitIndicatorOrders

        menu.Add(New MenuItemExtended(OrdersShowBuySells))
        menu.Add(New MenuItemExtended(OrdersShowProfitIndicator))
    End Sub

    Private Sub LoadChartTypeMenu(ByVal menu As MenuItemExtended)

        For Each _EnumItem In [Enum].GetValues(GetType(HistQuoteDataBaseRequest.EnumChartTypes))

            menu.Add(UIHelper.GetListBoxItemByEnum(_EnumItem))
            CType(menu.Items.Item(menu.Items.Count - 1), MenuItemExtended).Tag = "EnumChartTypes." & CStr(DirectCast(_EnumItem, Integer))

        Next

    End Sub


    Private Sub LoadChartIntervalMenu(ByVal menu As MenuItemExtended)

        ' Only the names returned by DataForm.GetFilteredEnumTypeNames get an item, so some
        ' intervals may have no entry. Each name is parsed back to its number for both the item
        ' and its tag.
        DataForm.GetFilteredEnumTypeNames(GetType(HistQuoteDataBaseRequest.EnumBarInterval)).ToList.ForEach(Sub(o1)
                                                                                                              Dim intervalValue As Integer = CInt(System.Enum.Parse(GetType(HistQuoteDataBaseRequest.EnumBarInterval), o1))
                                                                                                              menu.Add(UIHelper.GetListBoxItemByEnum(CType(intervalValue, HistQuoteDataBaseRequest.EnumBarInterval)))
                                                                                                              CType(menu.Items.Item(menu.Items.Count - 1), MenuItemExtended).Tag = "EnumBarInterval." & CStr(intervalValue)
                                                                                                          End Sub)

    End Sub

#End Region ' Main Chart Menu

#End Region ' Fields/Properties


End Class
