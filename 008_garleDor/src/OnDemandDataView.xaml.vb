' A WPF view that lists the on-demand data provider add-ins in a combo box, loads the chosen one
' with its input object, shows that input in the AddinSettings form, and binds the table returned
' by the add-in's GetData to DataGrid1. Construction runs Init, which fills the menu, pages and
' providers and selects the first provider. A saved layout may then re-select a provider and
' restore its input, and the Loaded event finally fetches the data. ProviderInputData and
' AddinObject are the shared state read by fetching, layout saving and file export. Left-clicking
' a row turns its symbol cell into a Quote and sends it through the link header.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports garleDor.Abstracts

Partial Public NotInheritable Class OnDemandDataView
    Implements garleDor.Interfaces.IExport, garleDor.Interfaces.ILayout, garleDor.Interfaces.ISubscribe, IDisposable

    Public Event OnLoadComplete()
    Public Event OnBeforeAddQuote(ByVal q As garleDor.Abstracts.Quote)
    Public Event OnAddQuoteComplete(ByVal q As garleDor.Abstracts.Quote)

    ''' <summary>
    ''' Set to a new GUID in Init and passed to the data manager in AddQuoteToRequest, so requests
    ''' are keyed to this view instance.
    ''' </summary>
    Public Property ItemGUID As String Implements Interfaces.ISubscribe.ItemGUID

    Private WithEvents SymbolLinkHeader1 As New SymbolLinkHeader

    ''' <summary>
    ''' Set only when LoadLayout finds child elements; the Loaded handler then skips its own
    ''' LoadData because the layout already ran it.
    ''' </summary>
    Public StateDataLoaded As Boolean
    ''' <summary>
    ''' True from Init until the Loaded event fires.
    ''' </summary>
    Public IsLoading As Boolean
    ''' <summary>
    ''' Input object of the current provider. LoadProvider, LoadDataFormProvider and OnDataChanged
    ''' replace it; GetProviderData, SaveLayout and SaveExport read it.
    ''' </summary>
    Private ProviderInputData As Object
    ''' <summary>
    ''' Declared as Object, so the GetData call on it in GetProviderData is late-bound.
    ''' </summary>
    Private AddinObject As Object

    Public Sub New()
        InitializeComponent()
        Me.Init()
    End Sub

    Public Property ShowGridHeader As System.Windows.Controls.DataGridHeadersVisibility
        Get
            Return Me.DataGrid1.HeadersVisibility
        End Get
        Set(ByVal value As System.Windows.Controls.DataGridHeadersVisibility)
            Me.DataGrid1.HeadersVisibility = value
        End Set
    End Property

    ReadOnly Property SymbolLinkHeader As SymbolLinkHeader
        Get
            Return SymbolLinkHeader1
        End Get
    End Property

    ''' <summary>
    ''' An Integer defaults to 0, which points at the first column, the same one frozen by
    ''' FrozenColumnCount = 1.
    ''' </summary>
    Private Property SymbolColumnIndex As Integer

    ''' <summary>
    ''' Called once from the constructor. LoadProviders runs last, after the grid and header are
    ''' configured, because it selects a provider, and that selection already triggers LoadData.
    ''' </summary>
    Private Sub Init()
        Me.IsLoading = True
        Me.InitTriggerMenu()
        Me.AddPages()
        ItemGUID = Guid.NewGuid().ToString
        SymbolLinkHeader1.ShowRemovebutton = False
        SymbolLinkHeader1.SymbolGroup.Visibility = Visibility.Collapsed
        SymbolLinkHeader1.ConfigureVisibility = Visibility.Visible
        SymbolLinkHeader1.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
        With Me.DataGrid1
            .HeadersVisibility = System.Windows.Controls.DataGridHeadersVisibility.Column
            .AutoGenerateColumns = True
            .GridLinesVisibility = Windows.Controls.DataGridGridLinesVisibility.All
            .IsReadOnly = True
            .SelectionMode = Windows.Controls.DataGridSelectionMode.Extended
            .MinColumnWidth = 16
            .MinColumnWidth = 16
            .AlternatingRowBackground = New Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White)
            .FontSize = 10
            .AllowDrop = True
            .CanUserReorderColumns = False
            .CanUserSortColumns = True
            .CanUserAddRows = False
            .FrozenColumnCount = 1
            .AutoGenerateColumns = True
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        End With
        GridManager.SetStyle(Me.DataGrid1)
        ' Set after GridManager.SetStyle, so this is the value in effect, replacing the Column
        ' value set in the With block above.
        DataGrid1.HeadersVisibility = DataGridHeadersVisibility.All
        ' Passing True as handledEventsToo makes the handler run even when the grid's cells have
        ' already marked the left-button event handled. Dispose removes this same handler.
        DataGrid1.AddHandler(UIElement.MouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf DataGrid1_MouseLeftButtonDown), True)
        Me.StackHeader.Children.Add(Me.SymbolLinkHeader1)
        Grid.SetColumn(Me.SymbolLinkHeader1, 1)

        Me.Providers.Width = 200

        Me.LoadProviders()
    End Sub


    Private WithEvents gm As New GridManager()

    Public Sub LoadLayout(ByVal e As XElement) Implements Interfaces.ILayout.LoadLayout
        Me.LoadLayout_Internal(e)
    End Sub

    ''' <summary>
    ''' Restores state only when the element has children; an empty element still falls through to
    ''' defaulting the selections and calling LoadData.
    ''' </summary>
    Private Sub LoadLayout_Internal(ByVal e As XElement)
        If e.HasElements Then
            Me.SymbolLinkHeader1.LoadLayout(e)


            If Providers.Items.Count > 0 Then 'Feb 18 2016
                Dim id As String = SuperSubBaseAbstract.LoadAttributeShared(e, "SelectedProvider", Nothing)
                ' For a String, comparing with Nothing treats Nothing and "" alike, so both a
                ' missing and an empty attribute skip the restore.
                If id <> Nothing Then
                    For Each it As ComboBoxItem In Providers.Items
                        If CType(it.Tag, Addin.AddinClassInfo).UniqueGUID = id Then
                            ' IsLoadingProviders is already False here, so this selection fires
                            ' Providers_SelectionChanged and LoadData. ProviderInputData therefore
                            ' belongs to the restored provider before the stored values are loaded
                            ' into it below.
                            Providers.SelectedItem = it
                            Exit For
                        End If
                    Next
                End If
            End If

            If Me.ProviderInputData IsNot Nothing Then
                CType(Me.ProviderInputData, Provider.ScannerProviderInput).LoadByKey(e, "ProviderInput")
            End If

            Try
                ' The width is stored as text by SaveLayout, e.g. "250" gives a 250-pixel column.
                ' The "None" default cannot convert to Double, and the exception is caught,
                ' leaving the width unchanged.
                Me.GridColumn.Width = New GridLength(CType(SuperSubBaseAbstract.LoadAttributeShared(e, "Splitter", "None"), Double))
            Catch ex As Exception

            End Try
            Me.StateDataLoaded = True
        End If
        If Me.Providers.SelectedItem Is Nothing Then Providers.SelectedIndex = 0
        If Me.Pages.SelectedItem Is Nothing Then Pages.SelectedIndex = 0
        ' LoadData only prepares the provider and its input form; the actual fetch happens in the
        ' Loaded handler.
        LoadData()
    End Sub

    Public Sub SaveLayout(ByVal e As XElement) Implements Interfaces.ILayout.SaveLayout
        SaveLayout_Internal(e)
    End Sub

    ''' <summary>
    ''' Writes the same keys LoadLayout reads back: "ProviderInput", "SelectedProvider" (the
    ''' add-in's UniqueGUID) and "Splitter".
    ''' </summary>
    Private Sub SaveLayout_Internal(ByVal e As XElement)
        If ProviderInputData IsNot Nothing Then
            CType(ProviderInputData, Provider.ScannerProviderInput).SaveToByKey(e, "ProviderInput")
        End If
        If Providers.SelectedItem IsNot Nothing Then
            SuperSubBaseAbstract.SaveAttributeShared(e, "SelectedProvider", CType(CType(Me.Providers.SelectedItem, ComboBoxItem).Tag, Addin.AddinClassInfo).UniqueGUID)
        End If
        ' CStr and the CType in LoadLayout both use the current culture for the Double.
        SuperSubBaseAbstract.SaveAttributeShared(e, "Splitter", CStr(Me.GridColumn.ActualWidth))
        Me.SymbolLinkHeader1.SaveLayout(e)

    End Sub


    Private Sub grsplSplitter_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles GridSplitter1.MouseEnter
        GridSplitter1.Opacity = 0.8
    End Sub

    Private Sub grsplSplitter_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles GridSplitter1.MouseLeave
        ' Keeps the splitter nearly transparent except while the mouse is over it.
        GridSplitter1.Opacity = 0.01
    End Sub

    ''' <summary>
    ''' OnLoadComplete is raised before IsLoading is cleared. GetProviderData runs only after the
    ''' provider and page selections are defaulted, so the first fetch uses whatever input LoadData
    ''' prepared.
    ''' </summary>
    Private Sub gsTT_Watch_List_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        UpdateColorsPensOpacity()

        RaiseEvent OnLoadComplete()
        Me.IsLoading = False
        If Not Me.StateDataLoaded Then
            LoadData()
        End If
        Try
            If Me.Providers.SelectedItem Is Nothing Then Providers.SelectedIndex = 0
        Catch ex As Exception

        End Try
        Try
            If Me.Pages.SelectedItem Is Nothing Then Pages.SelectedIndex = 0
        Catch ex As Exception

        End Try
        GetProviderData()
    End Sub

    Private Sub UpdateColorsPensOpacity()

    End Sub
    Private Sub gsTT_Watch_List_SizeChanged(sender As Object, e As Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        UpdateColorsPensOpacity()
    End Sub

    Private Sub AddQuoteToRequest(ByVal q As garleDor.Abstracts.Quote)
        ' Registers the quote with the shared data manager under this view's ItemGUID.
        MasterHolder.GetMaster.DataManager.AddToRequest(q, ItemGUID)
    End Sub

    Public Property IsLoadingPages As Boolean

    Public Property IsLoadingProviders As Boolean

    ''' <summary>
    ''' Count 0, which is also the default, becomes 100, giving items "Page 1" through "Page 100".
    ''' IsLoadingPages keeps Pages_SelectionChanged from fetching while the list is rebuilt.
    ''' </summary>
    Private Sub AddPages(Optional ByVal Count As Integer = 0)
        Me.IsLoadingPages = True
        If Count = 0 Then Count = 100
        Me.Pages.Items.Clear()
        For i As Integer = 1 To Count
            Me.Pages.Items.Add("Page " & i)
        Next
        Try
            Me.Pages.SelectedIndex = 0
        Catch ex As Exception

        End Try

        Me.IsLoadingPages = False
    End Sub

#Region "MENU"
    Private Sub InitTriggerMenu()
        Me.ConfigureTriggerMenu(Me.TriggerMenu)

    End Sub

    ''' <summary>
    ''' Adds one item per EnumMenuCommands value in declaration order. TriggerMenu_OnItemClick casts
    ''' each item's Tag back to the enum, so the items must carry the value in their Tag.
    ''' </summary>
    Private Sub ConfigureTriggerMenu(ByVal m As MenuExtended)
        For Each sc As EnumMenuCommands In [Enum].GetValues(GetType(EnumMenuCommands))
            m.Add(MenuItemExtended.FromEnum(sc))
        Next
    End Sub

    Private WithEvents TriggerMenu As New MenuExtended
    Private Sub TriggerMenu_OnItemClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles TriggerMenu.OnItemClick
        ' With nothing fetched yet, menu clicks do nothing.
        If Me.ProviderData Is Nothing OrElse Me.ProviderData.Data Is Nothing Then Exit Sub
        Dim c As EnumMenuCommands = CType(CType(sender, MenuItemExtended).Tag, EnumMenuCommands)
        EnumMenuItemClick(c)
    End Sub

    Public Enum EnumMenuCommands
        Export_All_Data
        Export_All_Symbols
    End Enum
    ''' <summary>
    ''' Export_All_Data exports the whole table; Export_All_Symbols also passes SymbolColumnIndex.
    ''' The file is offered for opening only when the export was neither cancelled nor failed.
    ''' </summary>
    Private Sub EnumMenuItemClick(ByVal c As EnumMenuCommands)
        If Me.ProviderData Is Nothing OrElse Me.ProviderData.Data Is Nothing Then Exit Sub
        Dim result As New Tools.ExportArgument
        Select Case c
            Case EnumMenuCommands.Export_All_Data
                result = Tools.Export.ExportComplete(Me.ProviderData.Data)
            Case EnumMenuCommands.Export_All_Symbols
                result = Tools.Export.ExportComplete(Me.ProviderData.Data, SymbolColumnIndex)
        End Select
        If result.CancelOrFailed = False Then
            Try
                If MessageBox.Show("Do you want to open file.", "", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                    System.Diagnostics.Process.Start(result.TargetFilePath)
                End If
            Catch
                MessageBox.Show("The file could not be opened.")
            End Try
        End If
    End Sub

    Private Sub SymbolLinkHeader1_OnConfigure(ByVal Args As ConfigurationHelperButtonArguments) Handles SymbolLinkHeader1.OnConfigure
        ' The configure button and a right-click on the grid open the same menu, each anchoring it
        ' to its own element.
        If Not Me.TriggerMenu.PlacementTarget Is SymbolLinkHeader1 Then Me.TriggerMenu.PlacementTarget = SymbolLinkHeader1
        Me.TriggerMenu.IsOpen = True
    End Sub

    Private Sub DataGrid1_MouseRightButtonDown(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles DataGrid1.MouseRightButtonDown
        If Not Me.TriggerMenu.PlacementTarget Is sender Then Me.TriggerMenu.PlacementTarget = CType(sender, UIElement)
        Me.TriggerMenu.IsOpen = True
    End Sub
#End Region

#Region "LINK_QUOTE"
    Private _CurrentQuote As garleDor.Abstracts.Quote
    ''' <summary>
    ''' The grid is bound to a DataTable's DefaultView, so a cell's DataContext is a DataRowView and
    ''' .Row gives the DataRow. Clicks whose context has no Row throw, and the outer Try swallows
    ''' this. Clicks while Ctrl is held are left to multi-row selection and send no link.
    ''' </summary>
    Private Sub DataGrid1_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles DataGrid1.MouseLeftButtonDown
        Try
            If e.OriginalSource.DataContext Is Nothing Then Exit Sub
            Dim ClickedRow As DataRow = e.OriginalSource.DataContext.Row
            If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                Exit Sub
            End If
            Try
                ' Reads the symbol column as text, builds a Quote from it and broadcasts it via
                ' SymbolLinkHeader1.SendLink.
                _CurrentQuote = New garleDor.Abstracts.Quote(CType(ClickedRow.Item(SymbolColumnIndex), String))
                If _CurrentQuote IsNot Nothing Then
                    Me.SymbolLinkHeader1.SendLink(_CurrentQuote)
                End If
            Catch

            End Try

        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Import_Export"
    Private _IsDisposing As Boolean

    ''' <summary>
    ''' The first call releases the menu, header, settings form, grid binding and layout children.
    ''' _IsDisposing then turns every later call into a no-op.
    ''' </summary>
    Protected Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not _IsDisposing Then 'im multithreaded this can happen
            If disposing Then
                Me._CurrentQuote = Nothing
                Me.TriggerMenu.PlacementTarget = Nothing
                Me.TriggerMenu.Items.Clear()
                Me.SymbolLinkHeader1.Dispose()
                ProviderInputData = Nothing
                AddinObject = Nothing
                AddinSettings.Dispose()
                Me.DataGrid1.RemoveHandler(UIElement.MouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf Me.DataGrid1_MouseLeftButtonDown))
                Me.DataGrid1.ItemsSource = Nothing
                Me.AddinSettings = Nothing
                Me.LayoutRoot.Children.Clear()
            End If
        End If
        _IsDisposing = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Standard pattern: release managed resources, then tell the GC no finalizer run is
        ' needed.
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Add_Remove_Providers"
    ''' <summary>
    ''' Fills the combo only when it is empty, so repeated calls don't duplicate entries. Each item
    ''' shows the add-in title and keeps a Copy of its info in Tag. Setting the index after the flag
    ''' is cleared fires SelectionChanged, which loads the first provider.
    ''' </summary>
    Private Sub LoadProviders()
        IsLoadingProviders = True
        Try
            If Me.Providers.Items.Count = 0 Then
                ' Keeps only entries whose AddinType is OnDemandDataProvider. A failure during the
                ' query leaves the combo empty or partly filled.
                Dim lst As List(Of Addin.AddinClassInfo) = ((From o As Addin.AddinClassInfo In MasterHolder.GetMaster.Applications.Strategy.OnDemandDataProvider Where o.AddinType = Addin.AddinClassInfo.EnumAddinType.OnDemandDataProvider).ToList)
                For Each wa As garleDor.Addin.AddinClassInfo In lst
                    Me.Providers.Items.Add(New ComboBoxItem())
                    With CType(Me.Providers.Items.Item(Me.Providers.Items.Count - 1), ComboBoxItem)
                        .Content = wa.Title
                        .Tag = wa.Copy
                    End With
                Next
            End If
        Catch ex As Exception

        End Try
        IsLoadingProviders = False
        If Me.Providers.SelectedItem Is Nothing Then Providers.SelectedIndex = 0
    End Sub

    Private Sub Providers_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles Providers.SelectionChanged
        If Me.IsLoadingProviders Then Exit Sub
        LoadData()
    End Sub

    Private Sub LoadData()
        ' Does nothing when no provider is selected.
        If Me.Providers.SelectedItem IsNot Nothing Then
            LoadProviderData(CType(Me.Providers.SelectedItem.tag, Addin.AddinClassInfo))
        End If
    End Sub

    Private Sub LoadProvider(ByVal wa As Addin.AddinClassInfo)
        ' Reloads when there is no add-in, no input, or the selected GUID differs. The GUID test
        ' runs only when both exist, because OrElse short-circuits after the Or. Re-selecting the
        ' same provider keeps the existing add-in and the edited input.
        If Me.AddinObject Is Nothing Or Me.ProviderInputData Is Nothing OrElse DirectCast(Me.AddinObject, Addin.AddinBase).AddinInfo.UniqueGUID <> wa.UniqueGUID Then
            Me.ProviderInputData = MasterHolder.GetMaster.Applications.Strategy.GetAddinInputObject(wa)
            Me.AddinObject = MasterHolder.GetMaster.Applications.Strategy.LoadAddin(wa)
        End If
    End Sub

    Private Sub LoadDataFormProvider(ByVal p As garleDor.Provider.OnDemandDataProviderInput, ByVal wa As Addin.AddinClassInfo)
        ' The form edits a Copy of p, and that Copy becomes the current input, which OnDataChanged
        ' later reads back.
        Me.ProviderInputData = p.Copy
        If Me.ProviderInputData IsNot Nothing Then
            Me.AddinSettings.LoadAnyPublicProperty = True
            Me.AddinSettings.ValidatePropertyBeforeAdding = True
            Me.AddinSettings.IgnoreColors = True
            Me.AddinSettings.IgnorePens = True
            Me.AddinSettings.AddinInfo = wa
            Me.AddinSettings.ShowPropertyHelp = Visibility.Collapsed
            Me.AddinSettings.DataFormItem = Me.ProviderInputData
        End If
    End Sub


    ''' <summary>
    ''' LoadProvider must run first so that the input handed to the form belongs to the selected
    ''' provider; no data is fetched here.
    ''' </summary>
    Private Sub LoadProviderData(ByVal wa As Addin.AddinClassInfo)
        Me.LoadProvider(wa)
        Me.LoadDataFormProvider(DirectCast(Me.ProviderInputData, garleDor.Provider.OnDemandDataProviderInput), wa)
    End Sub

    ''' <summary>
    ''' The last result from GetData, used both for the grid binding and by the export menu.
    ''' </summary>
    Private ProviderData As garleDor.Provider.OnDemandDataProviderOutput

    Private Sub GetProviderData()
        Try
            ' Needs both an input and an add-in. A result without a table binds an empty DataTable
            ' view, which clears the grid. An exception leaves the previous binding in place.
            If Me.ProviderInputData IsNot Nothing AndAlso Me.AddinObject IsNot Nothing Then
                Me.ProviderData = Me.AddinObject.GetData(Me.ProviderInputData)
                If Me.ProviderData IsNot Nothing AndAlso Me.ProviderData.Data IsNot Nothing Then
                    Me.DataGrid1.ItemsSource = Me.ProviderData.Data.DefaultView
                Else
                    Me.DataGrid1.ItemsSource = New DataTable().DefaultView
                End If
            End If
        Catch

        End Try
        Try
            ' If the input implements ISupportOnDemandDirectDataQuoteShortID, its symbol is shown
            ' in InputQuoteSample. With no input, GetType throws and the error is caught.
            If GetType(garleDor.Interfaces.ISupportOnDemandDirectDataQuoteShortID).IsAssignableFrom(ProviderInputData.GetType) Then
                Me.InputQuoteSample.Text = CType(Me.ProviderInputData, Interfaces.ISupportOnDemandDirectDataQuoteShortID).GetQuoteSymbol
            End If
        Catch ex As Exception

        End Try

    End Sub
#End Region

    Private _LoadedFromSettings As Boolean
    ''' <summary>
    ''' Any edit in the settings form makes the form's item the input and fetches again.
    ''' </summary>
    Private Sub OnDataChanged(ByVal Value As Object) Handles AddinSettings.DataChanged

        Try
            _LoadedFromSettings = True
            Me.ProviderInputData = AddinSettings.DataFormItem
            GetProviderData()
        Catch
        End Try
    End Sub
    Private Sub Pages_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles Pages.SelectionChanged
        ' Skips the fetch while AddPages is filling the list; otherwise a page change re-runs
        ' GetProviderData.
        If Me.IsLoadingPages Then Exit Sub
        Me._LoadedFromSettings = False
        Try
            GetProviderData()
        Catch

        End Try
    End Sub

    Private Sub btnLoad_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnLoad.Click
        Me.LoadSaveExport(False)
    End Sub

    Private Sub btnSave_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnSave.Click
        Me.LoadSaveExport(True)
    End Sub

    ''' <summary>
    ''' True exports through ExportWithOptions, passing this view as the IExport. False imports an
    ''' OnDemandDataSetting from the provider subfolder.
    ''' </summary>
    Private Sub LoadSaveExport(ByVal SaveExport As Boolean)
        If SaveExport Then
            MasterHolder.GetMaster.Applications.IO.ExportWithOptions(Me, MasterHolder.GetMaster.Applications.IO.GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.OnDemandDataProvider))
        Else
            Dim data As New Addin.OnDemandDataSetting
            If MasterHolder.GetMaster.Applications.IO.Import(data, MasterHolder.GetMaster.Applications.IO.GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.OnDemandDataProvider)) Then
                Me.LoadProvider(data.ProviderInfo)
                Me.LoadDataFormProvider(data.Input, data.ProviderInfo)
                ' Selecting the item fires LoadData for the same GUID, so LoadProvider keeps the
                ' add-in and the form receives a Copy of the imported input.
                For Each it As ComboBoxItem In Me.Providers.Items
                    If CType(it.Tag, Addin.AddinClassInfo).UniqueGUID = data.ProviderInfo.UniqueGUID Then
                        it.IsSelected = True
                        Exit For
                    End If
                Next
                Me.GetProviderData()
                MessageBox.Show("Import Complete!")
            End If
        End If
    End Sub


    ''' <summary>
    ''' The single filter is index 0, the case SaveExport handles.
    ''' </summary>
    Public Function GetExportFilters() As System.Collections.Generic.List(Of Abstracts.DialogFilter) Implements Interfaces.IExport.GetExportFilters
        Dim l As New List(Of DialogFilter)
        l.Add(New Abstracts.DialogFilter("*.ids_OnDemandDataSetting", "garleDor On Demand Data Setting"))
        Return l
    End Function

    ''' <summary>
    ''' Index 0 saves the input, the selected provider info and the add-in object to Path; any other
    ''' index returns False.
    ''' </summary>
    Public Function SaveExport(ByVal Index As Integer, ByVal Path As String, ByVal f As System.Collections.Generic.List(Of Abstracts.DialogFilter)) As Boolean Implements Interfaces.IExport.SaveExport
        Select Case Index
            Case 0 'garleDor On Demand Data Setting, the type Load imports

                Dim data As New Addin.OnDemandDataSetting
                data.Input = CType(CType(Me.ProviderInputData, Provider.ScannerProviderInput).Copy, Provider.ScannerProviderInput)
                data.ProviderInfo = CType(CType(Me.Providers.SelectedItem.tag, Addin.AddinClassInfo).Copy, Addin.AddinClassInfo)
                data.Provider = CType(Me.AddinObject, garleDor.Provider.ScannerProvider)
                Return MasterHolder.GetMaster.Applications.IO.SaveDirect(data, Path)
        End Select
        Return False
    End Function
End Class
