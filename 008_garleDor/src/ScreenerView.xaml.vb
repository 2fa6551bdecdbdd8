' A WPF screener view that lets the user pick a scanner provider add-in from a combo box, edit its
' input object in a settings form, and show the provider's DataTable output in a read-only, paged
' data grid. Init builds the menu, page list, grid settings and provider list; LoadLayout or the
' Loaded handler then selects a provider, creates its objects through LoadProvider, and LoadGrid
' fetches the data. ProviderObject, ProviderInputObject and ProviderOutput are the shared state
' that every reload, export and row click reads. The IsLoadingPages and IsLoadingProviders flags
' keep selection handlers from requesting data while their lists are being rebuilt.
Imports System.ComponentModel.DataAnnotations
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Imports garleDor.Addin

Partial Public NotInheritable Class ScreenerView
    Implements garleDor.Interfaces.IExport
    Implements garleDor.Interfaces.ILayout
    Implements garleDor.Interfaces.ISubscribe
    Implements IDisposable

    ''' <summary>
    ''' InitializeComponent must run first, because Init reads the named XAML elements DataGrid1,
    ''' Pages, ScreenerProviders and StackHeader.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Init()
    End Sub

    ''' <summary>
    ''' Raised by the Loaded handler before IsLoading is cleared and before the first LoadGrid.
    ''' </summary>
    Public Event OnLoadComplete()
    Public Event OnBeforeAddQuote(ByVal q As Abstracts.Quote)
    Public Event OnAddQuoteComplete(ByVal q As Abstracts.Quote)

    ''' <summary>
    ''' Given a fresh GUID in Init; AddNewItems passes it to the data manager as the key for this
    ''' view's quote requests.
    ''' </summary>
    Public Property ItemGUID As String Implements Interfaces.ISubscribe.ItemGUID

    Private WithEvents SymbolLinkHeader1 As New SymbolLinkHeader

    ''' <summary>
    ''' Set only when LoadLayoutShared finds child elements; the Loaded handler then skips its own
    ''' LoadProvider call.
    ''' </summary>
    Public StateDataLoaded As Boolean
    Public IsLoading As Boolean

    ''' <summary>
    ''' Both are typed as Object: they are cast to ScannerProviderInput or ScannerProvider where
    ''' needed, and LoadGrid calls GetData on ProviderObject through late binding.
    ''' </summary>
    Private ProviderInputObject As Object
    Private ProviderObject As Object

    Public Property ShowGridHeader As DataGridHeadersVisibility
        Get
            Return DataGrid1.HeadersVisibility
        End Get
        Set(value As DataGridHeadersVisibility)
            DataGrid1.HeadersVisibility = value
        End Set
    End Property

    Public ReadOnly Property SymbolLinkHeader As SymbolLinkHeader
        Get
            Return SymbolLinkHeader1
        End Get
    End Property

    ''' <summary>
    ''' Taken from ProviderOutput in LoadGrid and stays 0 until data arrives; row clicks read the
    ''' symbol from this column and the symbol export uses it.
    ''' </summary>
    Private Property SymbolColumnIndex As Integer

    Private Sub Init()
        IsLoading = True
        InitMenu()
        InitPages()
        ItemGUID = System.Guid.NewGuid.ToString

        '' SYMBOLLINKHEADER
        SymbolLinkHeader1.ShowRemovebutton = False
        ' The remove button and symbol group are hidden, but the configure button stays visible
        ' because its OnConfigure event is the header's way to open TriggerMenu.
        SymbolLinkHeader1.SymbolGroup.Visibility = Visibility.Collapsed
        SymbolLinkHeader1.ConfigureVisibility = Visibility.Visible
        SymbolLinkHeader1.HorizontalAlignment = Windows.HorizontalAlignment.Right

        With Me.DataGrid1
            'Default settings
            .HeadersVisibility = DataGridHeadersVisibility.Column
            ' Columns are generated from whatever DataTable the selected provider returns, so they
            ' change with the provider.
            .AutoGenerateColumns = True

            'Modifications
            .GridLinesVisibility = DataGridGridLinesVisibility.All
            .IsReadOnly = True
            .SelectionMode = DataGridSelectionMode.Extended
            .MinColumnWidth = 16
            .MinColumnWidth = 16
            .AlternatingRowBackground = New System.Windows.Media.SolidColorBrush(Colors.White)
            .FontSize = 10
            .AllowDrop = True
            .CanUserReorderColumns = False
            .CanUserSortColumns = True
            .CanUserAddRows = False
            ' Keeps the first column in place during horizontal scrolling.
            .FrozenColumnCount = 1

            'Order columns
            .AutoGenerateColumns = True

            .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        End With

        'set view Style
        GridManager.SetStyle(DataGrid1)

        ' Runs after GridManager.SetStyle, so the grid ends up with both row and column headers,
        ' overriding the Column-only value set above.
        DataGrid1.HeadersVisibility = DataGridHeadersVisibility.All

        ' The True argument makes the handler run even for clicks that the grid's cells have
        ' already marked as handled.
        DataGrid1.AddHandler(DataGrid.MouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf DataGrid1_MouseLeftButtonDown), True)

        '' Symbollink Header
        StackHeader.Children.Add(SymbolLinkHeader1)
        ' Places the header in column 1 of its parent grid, aligned right by the setting above.
        Grid.SetColumn(SymbolLinkHeader1, 1)
        ScreenerProviders.Width = 200
        ' Providers are added last, while ScreenerProviders has no selection, so nothing is loaded
        ' until a layout or the Loaded handler selects one.
        InitProviders()
    End Sub

    Private WithEvents gm As New GridManager

    Public Sub LoadLayout(ByVal e As System.Xml.Linq.XElement) Implements Interfaces.ILayout.LoadLayout
        LoadLayoutShared(e)
    End Sub
    ''' <summary>
    ''' Restores state only when the element has children; the provider and page defaults below and
    ''' the final LoadProvider run in every case.
    ''' </summary>
    Private Sub LoadLayoutShared(ByVal element As XElement)
        ''Load Symbol Link Header
        If element.HasElements Then
            SymbolLinkHeader1.LoadLayout(element)

            If ScreenerProviders.Items.Count > 0 Then

                ' Comparing with Nothing in VB treats an empty string as Nothing too, so a missing
                ' or empty GUID leaves the selection unchanged.
                Dim str = Abstracts.SuperSubBaseAbstract.LoadAttributeShared(element, ScreenerSelectedProviderAttribute, Nothing)
                If str <> Nothing Then

                    For Each item As ComboBoxItem In ScreenerProviders.Items
                        If CType(item.Tag, Addin.AddinClassInfo).UniqueGUID = str Then
                            ' Setting SelectedItem fires ScreenerProviders_SelectionChanged, which
                            ' creates ProviderInputObject; only after that can the saved input be
                            ' loaded into it below, and the LoadProvider at the end then binds a
                            ' copy to the settings form.
                            ScreenerProviders.SelectedItem = item
                            Exit For
                        End If
                    Next
                End If
            End If

            '' load scannerinput
            If ProviderInputObject IsNot Nothing Then CType(ProviderInputObject, Provider.ScannerProviderInput).LoadByKey(element, ScreenerProviderInputAttribute)


            Try
                ' When the attribute is missing, the default "None" cannot be converted to Double,
                ' so the exception is caught and the column keeps its width.
                GridColumn.Width = New GridLength(CType(Abstracts.SuperSubBaseAbstract.LoadAttributeShared(element, "Splitter", "None"), Double))
            Catch ex As Exception


            End Try

            Try
            Catch ex As Exception


            End Try


            StateDataLoaded = True

        End If

        ' Without a layout, or without a matching GUID, the first provider and the first page are
        ' used.
        If ScreenerProviders.SelectedItem Is Nothing Then
            ScreenerProviders.SelectedIndex = 0
        End If

        If Pages.SelectedItem Is Nothing Then
            Pages.SelectedIndex = 0
        End If

        LoadProvider()
    End Sub

    Public Sub SaveLayout(ByVal e As System.Xml.Linq.XElement) Implements Interfaces.ILayout.SaveLayout
        SaveLayoutShared(e)
    End Sub

    Const ScreenerProviderInputAttribute As String = "ProviderInput"
    Const ScreenerSelectedProviderAttribute As String = "SelectedProvider"


    ''' <summary>
    ''' Writes the same keys that LoadLayoutShared reads: provider input, selected provider GUID,
    ''' splitter width (the column's actual width) and the symbol link header layout.
    ''' </summary>
    Private Sub SaveLayoutShared(ByVal element As XElement)
        If ProviderInputObject IsNot Nothing Then CType(ProviderInputObject, Provider.ScannerProviderInput).SaveToByKey(element, ScreenerProviderInputAttribute)

        If ScreenerProviders.SelectedItem IsNot Nothing Then

            Abstracts.SuperSubBaseAbstract.SaveAttributeShared(element,
                                                               ScreenerSelectedProviderAttribute, CType(CType(ScreenerProviders.SelectedItem, ComboBoxItem).Tag, Addin.AddinClassInfo).UniqueGUID)

        End If


        Abstracts.SuperSubBaseAbstract.SaveAttributeShared(element,
                                                           "Splitter",
                                                           GridColumn.ActualWidth
                                                           )

        SymbolLinkHeader1.SaveLayout(element)
    End Sub


    'Splitter

    Private Sub grsplSplitter_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles GridSplitter1.MouseEnter
        GridSplitter1.Opacity = 0.8
    End Sub

    Private Sub grsplSplitter_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles GridSplitter1.MouseLeave
        ' The splitter fades almost fully out when the mouse leaves and shows at 0.8 opacity while
        ' hovered.
        GridSplitter1.Opacity = 0.01
    End Sub

    Private Sub gsTT_Watch_List_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        SetMaximumRows()

        RaiseEvent OnLoadComplete()
        IsLoading = False
        ' With no restored layout nothing is selected yet, so this LoadProvider returns at once;
        ' setting SelectedIndex below fires SelectionChanged, and that handler does the actual
        ' load.
        If Not StateDataLoaded Then LoadProvider()

        Try
            If ScreenerProviders.SelectedItem Is Nothing Then ScreenerProviders.SelectedIndex = 0
        Catch ex As Exception
        End Try
        Try
            If Pages.SelectedItem Is Nothing Then Pages.SelectedIndex = 0
        Catch ex As Exception
        End Try
        ' The first data fetch for the view happens here, after the provider objects exist.
        LoadGrid()
    End Sub
    Private Sub SetMaximumRows()
    End Sub

    Private Sub gsTT_Watch_List_SizeChanged(sender As System.Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        SetMaximumRows()
    End Sub

    ''' <summary>
    ''' Registers the quote with the shared data manager under this view's ItemGUID.
    ''' </summary>
    Private Sub AddNewItems(ByVal q As Abstracts.Quote)
        MasterHolder.GetMaster.DataManager.AddToRequest(q, ItemGUID)
    End Sub

    Public Property IsLoadingPages As Boolean

    ''' <summary>
    ''' A page count of 0 means 100 pages. For TotalPages = 3 the list becomes "Page 1" to "Page 3",
    ''' and list index i stands for SelectedPage i + 1. IsLoadingPages stops Pages_SelectionChanged
    ''' from fetching data during the rebuild.
    ''' </summary>
    Private Sub InitPages(Optional ByVal pageCount As Integer = 0)
        IsLoadingPages = True
        If pageCount = 0 Then pageCount = 100

        Pages.Items.Clear()

        For i As Integer = 1 To pageCount
            Pages.Items.Add("Page " & i)
        Next

        Try
            Pages.SelectedIndex = 0
        Catch ex As Exception
        End Try
        IsLoadingPages = False
    End Sub

    Private Sub InitMenu()
        InitShared(TriggerMenu)
    End Sub
    Private Sub InitShared(ByVal menu As MenuExtended)

        ' Adds one menu item for each enum value, in declaration order; the click handler casts
        ' the item's Tag back to the enum.
        For Each item As EnumMenuCommands In [Enum].GetValues(GetType(EnumMenuCommands))
            menu.Add(MenuItemExtended.FromEnum(item))
        Next

    End Sub

    Public Enum EnumMenuCommands
        Export_All_Data
        Export_All_Symbols
    End Enum

    Private WithEvents TriggerMenu As New MenuExtended

    Private Sub TriggerMenu_OnItemClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles TriggerMenu.OnItemClick
        ' Both exports need a fetched table, so clicks before the first successful LoadGrid do
        ' nothing.
        If ProviderOutput Is Nothing OrElse ProviderOutput.Data Is Nothing Then Exit Sub

        Dim item = CType(CType(sender, MenuItemExtended).Tag, EnumMenuCommands)

        Trigger(item)
    End Sub
    Private Sub Trigger(ByVal i As EnumMenuCommands)
        If ProviderOutput Is Nothing OrElse ProviderOutput.Data Is Nothing Then Exit Sub

        Dim args As Tools.ExportArgument = New Tools.ExportArgument

        Select Case i
            Case EnumMenuCommands.Export_All_Data
                args = Tools.Export.ExportComplete(ProviderOutput.Data)
            Case EnumMenuCommands.Export_All_Symbols
                ' Passes SymbolColumnIndex so this export can use the symbol column instead of the
                ' whole table.
                args = Tools.Export.ExportComplete(ProviderOutput.Data, SymbolColumnIndex)
        End Select

        ' The user is asked whether to open the file only when the export neither failed nor was
        ' cancelled; Process.Start opens it with its associated program, and any error from it
        ' shows a message.
        If args.CancelOrFailed = False Then
            Try
                'Ask the user if they want to open the file.
                If MessageBox.Show("Do you want to open file.",
                                   "",
                                   MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                    Process.Start(args.TargetFilePath)
                End If
            Catch

                MessageBox.Show("The file could not be opened.")
            End Try
        End If
    End Sub

    Private Sub SymbolLinkHeader1_OnConfigure(ByVal args As ConfigurationHelperButtonArguments) Handles SymbolLinkHeader1.OnConfigure
        ' The shared context menu is anchored to whichever element opened it: the header here, the
        ' grid on right-click.
        If Not TriggerMenu.PlacementTarget Is SymbolLinkHeader1 Then TriggerMenu.PlacementTarget = SymbolLinkHeader1
        TriggerMenu.IsOpen = True
    End Sub

    Private Sub DataGrid1_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles DataGrid1.MouseRightButtonDown
        If Not TriggerMenu.PlacementTarget Is sender Then TriggerMenu.PlacementTarget = sender
        TriggerMenu.IsOpen = True
    End Sub

    Private Sub DataGrid1_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles DataGrid1.MouseLeftButtonDown
        Try
            ' OriginalSource is used late-bound: the click must land on an element whose
            ' DataContext is a row view exposing Row. Clicks on headers or empty space throw, and
            ' the outer Try swallows that.
            If e.OriginalSource.DataContext Is Nothing Then Exit Sub
            Dim row As DataRow = e.OriginalSource.DataContext.Row

            ' With Ctrl held, no link is sent, so Ctrl multi-selection does not broadcast each
            ' row's symbol.
            If Input.Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Input.Keyboard.IsKeyDown(Key.RightCtrl) Then
            Else
                Try
                    ' The symbol is read from the provider-reported column, converted to a quote
                    ' and sent to linked views.
                    q = New Abstracts.Quote(CStr(row(SymbolColumnIndex)))
                    If q IsNot Nothing Then
                        SymbolLinkHeader1.SendLink(q)

                    End If
                Catch
                End Try
            End If

        Catch ex As Exception

        End Try


    End Sub

    Private q As Abstracts.Quote
    Private disposedValue As Boolean
    Private ProviderOutput As Provider.ScannerProviderOutput
    Private isUpdatedFromProvider As Boolean

    ''' <summary>
    ''' Managed resources are released only when disposing is True, and disposedValue is set in
    ''' every case, so a second call does nothing. The handler removal matches the AddHandler in
    ''' Init.
    ''' </summary>
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                q = Nothing

                TriggerMenu.PlacementTarget = Nothing
                TriggerMenu.Items.Clear()
                SymbolLinkHeader1.Dispose()


                ProviderInputObject = Nothing
                ProviderObject = Nothing
                AddinSettings.Dispose()
                DataGrid1.RemoveHandler(DataGrid.MouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf DataGrid1_MouseLeftButtonDown))
                DataGrid1.ItemsSource = Nothing

                AddinSettings = Nothing
                LayoutRoot.Children.Clear()
            End If

        End If
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


#Region "Scanner Provider"
    Public Property IsLoadingProviders As Boolean

    ''' <summary>
    ''' The list is built only while empty. Each item's Tag holds a copy of the add-in info, and
    ''' selection matching elsewhere compares its UniqueGUID. An exception leaves the list partly
    ''' filled or empty.
    ''' </summary>
    Private Sub InitProviders()
        IsLoadingProviders = True
        Dim AddinsProvider As List(Of Addin.AddinClassInfo)
        Try

            If ScreenerProviders.Items.Count = 0 Then
                AddinsProvider = MasterHolder.GetMaster.Applications.Strategy.StrategyScannerProvider.Where(Function(o) o.AddinType = Addin.AddinClassInfo.EnumAddinType.ScannerProvider).ToList

                For Each addinInfo In AddinsProvider
                    ScreenerProviders.Items.Add(New ComboBoxItem)
                    With CType(ScreenerProviders.Items(ScreenerProviders.Items.Count - 1), ComboBoxItem)
                        .Content = addinInfo.Title
                        .Tag = addinInfo.Copy
                    End With
                Next
            End If

        Catch ex As Exception

        End Try


        IsLoadingProviders = False
    End Sub

    Private Sub ScreenerProviders_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ScreenerProviders.SelectionChanged
        If IsLoadingProviders Then Exit Sub

        LoadProvider()
    End Sub

    Private Sub LoadProvider()
        If ScreenerProviders.SelectedItem Is Nothing Then Exit Sub
        LoadProviderShared(CType(ScreenerProviders.SelectedItem.tag, Addin.AddinClassInfo))
    End Sub

    Private Sub LoadProviderObject(info As Addin.AddinClassInfo)
        ' Or and OrElse are evaluated left to right, so the GUID comparison runs only when both
        ' objects exist. New objects are created when either object is missing or the selected
        ' provider differs; otherwise the current input and provider are kept.
        If ProviderObject Is Nothing Or ProviderInputObject Is Nothing OrElse CType(ProviderObject, Provider.ScannerProvider).AddinInfo.UniqueGUID <> info.UniqueGUID Then
            ProviderInputObject = MasterHolder.GetMaster.Applications.Strategy.GetAddinInputObject(info)
            ProviderObject = MasterHolder.GetMaster.Applications.Strategy.LoadAddin(info)
        End If

    End Sub

    Private Sub LoadProviderSettings(input As Provider.ScannerProviderInput, info As Addin.AddinClassInfo)

        ' The settings form gets input.Copy, not the object passed in, and ProviderInputObject is
        ' replaced by that copy.
        ProviderInputObject = input.Copy

        If ProviderInputObject IsNot Nothing Then
            AddinSettings.LoadAnyPublicProperty = True
            AddinSettings.ValidatePropertyBeforeAdding = True
            AddinSettings.IgnoreColors = True
            AddinSettings.IgnorePens = True
            AddinSettings.AddinInfo = info
            AddinSettings.ShowPropertyHelp = Visibility.Collapsed
            AddinSettings.DataFormItem = ProviderInputObject

        End If
    End Sub

    Private Sub LoadProviderShared(info As Addin.AddinClassInfo)
        ' init provider base object 
        LoadProviderObject(info)
        ' The provider object is loaded first because it may create the ProviderInputObject that
        ' the settings step copies.
        LoadProviderSettings(ProviderInputObject, info)


    End Sub

    Private Sub LoadGrid()
        Try
            If ProviderInputObject IsNot Nothing AndAlso ProviderObject IsNot Nothing Then
                ' The page to fetch comes from the input's SelectedPage. The page list is rebuilt
                ' from TotalPages only after a settings change, so normal paging does not reset
                ' the page list.
                ProviderOutput = ProviderObject.GetData(ProviderInputObject)

                If ProviderOutput IsNot Nothing AndAlso ProviderOutput.Data IsNot Nothing Then
                    DataGrid1.ItemsSource = ProviderOutput.Data.DefaultView
                    SymbolColumnIndex = ProviderOutput.SymbolColumnIndex

                    If isUpdatedFromProvider Then InitPages(ProviderOutput.TotalPages)

                Else
                    ' A null result shows an empty table; an exception leaves the previous rows in
                    ' place.
                    DataGrid1.ItemsSource = (New DataTable).DefaultView
                End If
            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' An edited input always restarts at page 1 and sets the flag that makes LoadGrid rebuild the
    ''' page list.
    ''' </summary>
    Private Sub AddinSettings_DataChanged(sender As Object) Handles AddinSettings.DataChanged
        Try
            isUpdatedFromProvider = True
            ProviderInputObject = AddinSettings.DataFormItem
            CType(ProviderInputObject, Provider.ScannerProviderInput).SelectedPage = 1
            LoadGrid()
        Catch
        End Try
    End Sub

    Private Sub Pages_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Pages.SelectionChanged
        If IsLoadingPages Then Exit Sub
        isUpdatedFromProvider = False
        Try
            ' The zero-based list index becomes a one-based page: "Page 3" is index 2 and sends
            ' SelectedPage 3.
            CType(ProviderInputObject, Provider.ScannerProviderInput).SelectedPage = Pages.SelectedIndex + 1
            LoadGrid()

        Catch
        End Try
    End Sub

#End Region

#Region "Export"
    Private Sub btnLoad_Click(sender As Object, e As RoutedEventArgs) Handles btnLoad.Click
        ImportExportHandling()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        ImportExportHandling(True)
    End Sub
    ''' <summary>
    ''' On import, the provider and settings are loaded from the file and the matching combo item is
    ''' selected. Because LoadProviderObject keeps instances whose GUID matches, the selection
    ''' change this fires does not replace the imported input. A cancelled or failed import does
    ''' nothing.
    ''' </summary>
    Private Sub ImportExportHandling(Optional isExport As Boolean = False)

        If isExport Then
            MasterHolder.GetMaster.Applications.IO.ExportWithOptions(Me, MasterHolder.GetMaster.Applications.IO.GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.ScannerSettings))
        Else
            Dim input = New Addin.ScannerSetting()
            If MasterHolder.GetMaster.Applications.IO.Import(input, MasterHolder.GetMaster.Applications.IO.GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.ScannerSettings)) Then
                LoadProviderObject(input.ProviderInfo)
                LoadProviderSettings(input.Input, input.ProviderInfo)

                For Each item As ComboBoxItem In ScreenerProviders.Items
                    If CType(item.Tag, Addin.AddinClassInfo).UniqueGUID = input.ProviderInfo.UniqueGUID Then
                        item.IsSelected = True
                        Exit For
                    End If
                Next


                LoadGrid()
                MessageBox.Show("Import Complete!")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only one filter is offered, so SaveExport handles only index 0.
    ''' </summary>
    Public Function GetExportFilters() As List(Of Abstracts.DialogFilter) Implements Interfaces.IExport.GetExportFilters
        Dim filter = New List(Of Abstracts.DialogFilter)
        filter.Add(New Abstracts.DialogFilter("*.ids_ScannerSetting", "garleDor Scanner Setting"))
        Return filter
    End Function
    ''' <summary>
    ''' Saves copies of the current input and of the selected provider's info, together with the
    ''' provider object itself; any other filter index returns False.
    ''' </summary>
    Public Function SaveExport(Index As Integer, Path As String, f As List(Of Abstracts.DialogFilter)) As Boolean Implements Interfaces.IExport.SaveExport

        Select Case Index
            Case 0

                Dim input As New Addin.ScannerSetting
                input.Input = CType(ProviderInputObject, Provider.ScannerProviderInput).Copy
                input.ProviderInfo = CType(ScreenerProviders.SelectedItem.tag, Addin.AddinClassInfo).Copy
                input.Provider = ProviderObject

                Return MasterHolder.GetMaster.Applications.IO.SaveDirect(input, Path)
        End Select
        Return False
    End Function

#End Region

End Class
