' Shows a watch list of quotes in a WPF data grid and keeps each listed quote subscribed with the
' shared data manager under this view's ItemGUID. Quotes come in through the symbol link header, a
' saved layout or an import, and go through AddToList, which subscribes them. displaygriditems
' then binds the grid once to a CollectionViewSource over a shared quote pool, and ListOfQuotes
' filters it down to the listed symbols. SaveLayout writes columns, sort, quotes and header state,
' and LoadLayout reads them back. In top-list mode a combo box picks a provider list whose quotes
' fill the grid. Dispose drops every subscription made under the GUID.
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Imports garleDor.Abstracts
Imports garleDor.Interfaces
Imports garleDor.Tools

Public NotInheritable Class WatchListView
    Implements IColumnConfigure, IDisposable, IExport, ILayout, ISaveLoad, ISubscribe, IWindowsSetup
    ''' <summary>
    ''' Raised at the end of the Loaded handler, after defaults are applied if needed and the grid
    ''' is bound.
    ''' </summary>
    Public Event OnLoadComplete()
    ''' <summary>
    ''' Raised by AddQuote before the quote is listed and subscribed; OnAddQuoteComplete follows
    ''' once the grid has been refreshed.
    ''' </summary>
    Public Event OnBeforeAddQuote(q As Quote)
    Public Event OnAddQuoteComplete(q As Quote)

    ''' <summary>
    ''' Set to a new GUID in the constructor and passed to every AddToRequest and UnSubscribe call,
    ''' so Dispose can release all of this view's requests by this one key.
    ''' </summary>
    Public Property ItemGUID As String Implements ISubscribe.ItemGUID
    ''' <summary>
    ''' Set by LoadDefaultColumns and displaygriditems; the Loaded handler loads defaults only while
    ''' it is False, so a layout loaded before the control appears is not overwritten.
    ''' </summary>
    Public DataLoaded As Boolean

    ''' <summary>
    ''' Popup menu opened from the header's configure button; its clicks are dispatched by each
    ''' item's Tag in TriggerMenu_OnItemClick.
    ''' </summary>
    Private WithEvents TriggerMenu As New MenuExtended
#Region "Save"
    Private WithEvents SymbolLinkHeader1 As New SymbolLinkHeader
#End Region

    ''' <summary>
    ''' Holds each watched quote at most once, compared with IsTheSame, and also serves as the
    ''' grid's filter; Dispose sets it to Nothing.
    ''' </summary>
    Public ListOfQuotes As New BaseFilter
    ''' <summary>
    ''' Column names applied by displaygriditems only when the grid has no columns yet; replaced by
    ''' LoadLayout, OnColumnConfigureCommit and SetColumns.
    ''' </summary>
    Public Columns As New List(Of DataColumn)

    ''' <summary>
    ''' True exports this view through the IO export dialog; False imports a "WatchList" file and
    ''' shows the message only when Import returns True.
    ''' </summary>
    Private Sub Configure(Save As Boolean)

        If Save Then
            GetMaster.Applications.IO.ExportWithOptions(Me)
        Else
            If GetMaster.Applications.IO.Import(Me, "WatchList") Then
                MessageBox.Show("Import Complete!")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Its Source is assigned once in displaygriditems and its View becomes the grid's ItemsSource;
    ''' sort descriptions from a layout are loaded into it.
    ''' </summary>
    Private cvsDataGrid1 As CollectionViewSource = New CollectionViewSource

    Private Sub ConfigureGrid()
        ' Passes this view, which implements IColumnConfigure, along with a blank Quote to
        ' describe the available columns.
        GridManager.ConfigureGridColumns(DataGrid1, New Quote, Me)
    End Sub

    Private Sub AddMenuItems()
        Me.FillMenu(TriggerMenu)
    End Sub

    ''' <summary>
    ''' The Tag strings must match the Select Case in TriggerMenu_OnItemClick; exportButton carries
    ''' the load (ImportWatchList) tag and saveButton the export tag.
    ''' </summary>
    Private Sub FillMenu(menu As MenuExtended)
        Dim saveButton As New MenuItemExtended
        Dim exportButton As New MenuItemExtended
        Dim configureButton As New MenuItemExtended

        configureButton.Content = "Configure Grid Columns"
        configureButton.Tag = "ConfigureGrid"

        exportButton.Content = "Load Watch List"
        exportButton.Tag = "ImportWatchList"

        saveButton.Content = "Save Watch List"
        saveButton.Tag = "ExportWatchList"

        menu.Add(configureButton)
        menu.AddSeparator()
        menu.Add(exportButton)
        menu.Add(saveButton)
    End Sub

    Private Sub TriggerMenu_OnItemClick(sender As Object, e As RoutedEventArgs) Handles TriggerMenu.OnItemClick
        ' Only the text before the first dot is compared, so "ConfigureGrid.x" still opens the
        ' column setup; an unknown tag does nothing.
        Dim tagstring() As String = CType(sender, MenuItemExtended).Tag.ToString.Split(".")

        Dim SwitchValue = tagstring(0)
        Select Case SwitchValue
            Case "ConfigureGrid" : ConfigureGrid()
            Case "ExportWatchList" : Configure(True)
            Case "ImportWatchList" : Configure(False)
        End Select
    End Sub
    Public ReadOnly Property WindowSetup As WindowsSetup Implements IWindowsSetup.WindowSetup
        Get
            ' A new WindowsSetup is built on each read: 300 by 300, at least 300 wide and 100
            ' high, resizable, and included in saved layouts.
            Dim setup As New WindowsSetup
            With setup
                .Width = 300
                .Height = 300
                .MinHeight = 100
                .MinWidth = 300
                .CanResize = True
                .SavesToLayout = True
            End With
            Return setup
        End Get
    End Property

    ''' <summary>
    ''' TopList makes UpdateViewBasedOnDisplayType add the list picker, and makes displaygriditems
    ''' bind to the top-list pool without a filter.
    ''' </summary>
    Enum EnumDisplayType
        Watchlist
        TopList
    End Enum

    ''' <summary>
    ''' Passes straight through to the grid; the constructor leaves headers hidden until this is
    ''' set.
    ''' </summary>
    Public Property ShowGridHeader() As Windows.Controls.DataGridHeadersVisibility
        Get
            Return Me.DataGrid1.HeadersVisibility
        End Get
        Set(ByVal value As Windows.Controls.DataGridHeadersVisibility)
            Me.DataGrid1.HeadersVisibility = value
        End Set
    End Property

    ''' <summary>
    ''' ResizeGrid reads this to decide whether to take the header's height off the grid; setting it
    ''' False collapses the controls stack.
    ''' </summary>
    Public Property SHowHeaderControls As Boolean
        Get
            Return Me.ControlsStack.Visibility = Windows.Visibility.Visible
        End Get
        Set(ByVal value As Boolean)
            Me.ControlsStack.Visibility = UIHelper.ToVisibilityCollasped(value)
        End Set
    End Property

    Private datagridweakreference As WeakReference
    Private cvsweakreference As WeakReference
    Public ReadOnly Property SymbolLinkHeader As SymbolLinkHeader
        Get
            Return SymbolLinkHeader1
        End Get
    End Property

    ''' <summary>
    ''' Must be set before displaygriditems first runs, because the grid's source pool is chosen
    ''' only once; UpdateViewBasedOnDisplayType must be called after changing it.
    ''' </summary>
    Public Property DisplayType As EnumDisplayType = EnumDisplayType.Watchlist
    Public Sub New()

        Me.InitializeComponent()

        ItemGUID = Guid.NewGuid.ToString()
        SymbolLinkHeader1.ShowRemovebutton = True
        ' Index 0 keeps the header at the top of the controls stack; a top-list picker added later
        ' is inserted above it.
        Me.ControlsStack.Children.Insert(0, SymbolLinkHeader1)
        SymbolLinkHeader1.SymbolGroup.Visibility = Visibility.Visible
        Me.SymbolLinkHeader1.ConfigureVisibility = Visibility.Visible
        With Me.DataGrid1
            .HeadersVisibility = Windows.Controls.DataGridHeadersVisibility.Column
            .AutoGenerateColumns = True
            .GridLinesVisibility = Windows.Controls.DataGridGridLinesVisibility.All
            .IsReadOnly = True
            .SelectionMode = Windows.Controls.DataGridSelectionMode.Single
            .MinColumnWidth = 16
            .MinColumnWidth = 16
            .AlternatingRowBackground = New Media.SolidColorBrush(Media.Colors.White)
            .FontSize = 10
            .AllowDrop = True
            .CanUserSortColumns = True
            .CanUserAddRows = False
        End With
        With Me.DataGrid1
            .FrozenColumnCount = 1
            ' Replaces the True set in the first block, so columns come only from Columns through
            ' the GridManager instance.
            .AutoGenerateColumns = False
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        End With
        datagridweakreference = New WeakReference(DataGrid1)
        cvsweakreference = New WeakReference(cvsDataGrid1)
        GridManager.SetStyle(DataGrid1)
        ' This is the last assignment, so headers start hidden despite the Column value set above.
        DataGrid1.HeadersVisibility = Controls.DataGridHeadersVisibility.None
        ' Passing True as handledEventsToo lets the click reach the handler even after the
        ' DataGrid has marked it handled for row selection.
        DataGrid1.AddHandler(ListView.MouseLeftButtonDownEvent, New Input.MouseButtonEventHandler(AddressOf DataGrid1_MouseLeftButtonDown), True)

        Me.AddMenuItems()

    End Sub

    Private WithEvents _Toplists As ComboBox
    ''' <summary>
    ''' Acts only in TopList mode. It hides the symbol group and creates the picker once, guarded by
    ''' the Nothing check. The picker stays empty when the primary provider does not implement
    ''' ISupportEquityTopListEnumerations.
    ''' </summary>
    Public Sub UpdateViewBasedOnDisplayType()
        If Me.DisplayType = EnumDisplayType.TopList Then
            SymbolLinkHeader1.SymbolGroup.Visibility = Visibility.Collapsed
            If _Toplists Is Nothing Then
                _Toplists = New ComboBox With {.DisplayMemberPath = "Value", .SelectedValuePath = "Key"}
                Dim lists = TryCast(GetMaster.PrimaryProvider, Provider.ISupportEquityTopListEnumerations)
                If lists IsNot Nothing Then _Toplists.ItemsSource = lists.GetTopListEnumerations
                Me.ControlsStack.Children.Insert(0, _Toplists)
            End If
        End If
    End Sub

    ''' <summary>A chosen top list replaces this view's request; the grid shows the quotes the provider returns for it.</summary>
    Private Sub _Toplists_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles _Toplists.SelectionChanged
        ' A cleared selection leaves the current list showing.
        If _Toplists.SelectedValue Is Nothing Then Return
        With GetMaster.DataManager
            ' The previous list's request under this GUID is dropped, and the top-list pool (the
            ' grid's source in this mode) is emptied before the new list is requested.
            .Pools(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Equity_Top_List_Request).UnSubscribe(Me.ItemGUID)
            .PoolOfTopListQuotes.Items.Clear()
            .AddToRequest(New EquityTopListRequest With {.Key = CStr(_Toplists.SelectedValue)}, Me.ItemGUID)
        End With
    End Sub

    ''' <summary>
    ''' This instance is held WithEvents so its BeforeAddBindedColumns event can attach quote
    ''' templates; the static GridManager members are used elsewhere.
    ''' </summary>
    Private WithEvents gm As New GridManager
    ''' <summary>
    ''' Appends without clearing, so callers either clear Columns first (LoadDefaults) or call it
    ''' only when Columns is empty (LoadLayout).
    ''' </summary>
    Friend Sub LoadDefaultColumns()
        DataLoaded = True
        Dim Defaults = New Quote().GetDefaultColumns()
        For Each Column In Defaults
            Columns.Add(New DataColumn(Column))
        Next
        Defaults = Nothing
    End Sub

    ''' <summary>
    ''' Clears the list without calling UnSubscribe for each quote, unlike ClearAllQuotes.
    ''' </summary>
    Friend Sub LoadDefaults()
        Me.ListOfQuotes.Clear()
        Me.Columns.Clear()
        LoadDefaultColumns()
    End Sub
    ''' <summary>
    ''' An element with children restores the header. It then unsubscribes and clears the current
    ''' quotes, re-adds each saved quote, restores columns (defaults when none were saved) and sort,
    ''' and binds the grid. A quote that fails to load is skipped silently. An element without
    ''' children only loads defaults.
    ''' </summary>
    Public Sub LoadLayout(e As System.Xml.Linq.XElement) Implements ILayout.LoadLayout
        Dim abstract As BaseAbstract
        Dim quotes, x As XElement
        Dim quote As Quote

        If e.HasElements Then
            SymbolLinkHeader1.LoadLayout(e)
            abstract = New BaseAbstract
            ClearAllQuotes()
            quotes = e.Element("Quotes")
            quote = New Quote

            ' Each child is one quote as written by SaveMinimum in SaveLayout; AddToList also
            ' subscribes it.
            For Each x In quotes.Elements
                Try
                    quote = New Quote
                    quote.Load(x)
                    Me.AddToList(quote)
                Catch ex As Exception
                End Try
            Next
            Columns = GridManager.LoadColumnInfo(Me.DataGrid1, e)
            If Columns.Count = 0 Then
                LoadDefaultColumns()
            End If
            gm.ApplyBindedColumnsWithIntercept(DataGrid1, New Quote, GridManager.LoadColumnInfo(Me.DataGrid1, e))
            Try
                ' Old sort descriptions are cleared so saved ones replace them; a sort that fails
                ' to load leaves the view unsorted.
                Me.cvsDataGrid1.SortDescriptions.Clear()
                GridManager.LoadSortInfo(Me.DataGrid1, e, cvsDataGrid1.SortDescriptions)
            Catch ex As Exception
            End Try
            displaygriditems()
        Else
            Me.LoadDefaults()
        End If
    End Sub
    ''' <summary>
    ''' Writes the column info, then the sort info, then a "Quotes" element, then the header state;
    ''' LoadLayout finds the quotes by that element name.
    ''' </summary>
    Public Sub SaveLayout(e As System.Xml.Linq.XElement) Implements ILayout.SaveLayout

        Dim s As XElement

        e.Add(GridManager.SaveColumnInfo(DataGrid1))
        e.Add(GridManager.SaveSortInfo(Me.DataGrid1))
        s = BaseAbstract.CreateNewByName("Quotes")
        For Each Q In ListOfQuotes
            ' Each quote is passed through DataManager.GetOrReturnSame before its SaveMinimum
            ' output is written.
            s.Add(GetMaster.DataManager.GetOrReturnSame(Q).SaveMinimum)
        Next
        e.Add(s)
        SymbolLinkHeader1.SaveLayout(e)

    End Sub
    ''' <summary>
    ''' Entries that are Nothing are ignored by the duplicate check. AddToRequest runs even when an
    ''' equal quote is already listed, so adding the same symbol twice leaves one entry but makes
    ''' two requests.
    ''' </summary>
    Private Sub AddToList(quote As Quote)
        If Me.ListOfQuotes.FirstOrDefault(Function(e As Quote) (e IsNot Nothing AndAlso e.IsTheSame(quote))) Is Nothing Then
            ListOfQuotes.Add(quote)
        End If
        GetMaster.DataManager.AddToRequest(quote, True, Me.ItemGUID)
    End Sub

    ''' <summary>
    ''' Each step runs only when its target is missing, so repeated calls only re-apply the filter;
    ''' to rebuild columns, callers clear DataGrid1.Columns first.
    ''' </summary>
    Private Sub displaygriditems()
        DataLoaded = True
        If Me.cvsDataGrid1.Source Is Nothing Then
            ' The grid's source is the shared pool of all quotes (of the top-list quotes in top-list
            ' mode), set only once. This list's filter narrows it to the watched symbols.
            Me.cvsDataGrid1.Source = If(DisplayType = EnumDisplayType.TopList, GetMaster.DataManager.PoolOfTopListQuotes.Items, GetMaster.DataManager.PoolOfQuotes.Items)
        End If
        ' Assigning Filter makes the view re-evaluate every item, so reassigning it on each call
        ' picks up symbols added to or removed from ListOfQuotes. A top list shows its whole pool.
        If DisplayType <> EnumDisplayType.TopList Then cvsDataGrid1.View.Filter = AddressOf ListOfQuotes.IsFiltered
        If Me.DataGrid1.Columns.Count = 0 Then
            Me.gm.ApplyBindedColumnsWithIntercept(Me.DataGrid1, New Quote, Columns)
        End If
        If DataGrid1.ItemsSource Is Nothing Then
            Me.DataGrid1.ItemsSource = cvsDataGrid1.View
        End If
    End Sub


    ''' <summary>
    ''' The grid is sized first, defaults are loaded only if neither a layout nor defaults were
    ''' loaded earlier, and then the grid is bound.
    ''' </summary>
    Private Sub gsTT_Watch_List_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        ResizeGrid()

        If DataLoaded = False Then
            Me.LoadDefaults()
        End If

        Me.displaygriditems()
        RaiseEvent OnLoadComplete()
    End Sub

    Private Sub ResizeGrid()
        Try
            If Me.SHowHeaderControls Then
                ' For example, an ActualHeight of 300 with a 40-high header gives a grid of 260; a
                ' negative result is rejected by WPF, and the catch keeps the old height.
                DataGrid1.Height = Me.ActualHeight - SymbolLinkHeader1.ActualHeight
            Else
                DataGrid1.Height = Me.ActualHeight
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub gsTT_Watch_List_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ResizeGrid()
    End Sub

    ''' <summary>
    ''' Unlike AddQuote, it only subscribes under this view's GUID and leaves ListOfQuotes
    ''' unchanged.
    ''' </summary>
    Private Sub AddQuoteFromDrop(q As Abstracts.Quote)
        GetMaster.DataManager.AddToRequest(q, Me.ItemGUID)
    End Sub

    ''' <summary>
    ''' q must be an item of ListOfQuotes, since its IndexOf result is passed straight to RemoveAt;
    ''' it is unsubscribed before it is removed.
    ''' </summary>
    Private Sub RemoveQuote(q As Quote)
        Dim index As Integer = ListOfQuotes.IndexOf(q)

        GetMaster.DataManager.UnSubscribe(q, Me.ItemGUID)
        ListOfQuotes.RemoveAt(index)

    End Sub
    ''' <summary>
    ''' The quote from the row last clicked; the Delete key and the header's remove button remove
    ''' it, and it is cleared afterwards.
    ''' </summary>
    Dim dragdropQuote As Quote
    Private Sub RemoveQuotefromdg()

        If dragdropQuote IsNot Nothing Then
            Try
                For Each d In ListOfQuotes
                    Dim s As Quote = d
                    If s.IsTheSame(dragdropQuote) Then
                        Me.RemoveQuote(s)
                        ' Leaving the loop right after the removal avoids continuing a For Each
                        ' over a list that has just changed.
                        Exit For
                    End If
                Next
                dragdropQuote = Nothing
                ' Re-applies the filter so the removed symbol drops out of the grid.
                displaygriditems()
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub DataGrid1_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles DataGrid1.KeyDown
        Select Case e.Key
            ' Removes the quote recorded by the last left click.
            Case Input.Key.Delete : Me.RemoveQuotefromdg()
        End Select
    End Sub
    Private Sub Symbollink1_ConfigureButtonClicked(ByVal s As ConfigurationHelperButtonArguments) Handles SymbolLinkHeader1.OnConfigure
        ' The header becomes the placement target on first use, so the menu opens beside the
        ' configure button.
        If Me.TriggerMenu.PlacementTarget IsNot SymbolLinkHeader1 Then Me.TriggerMenu.PlacementTarget = SymbolLinkHeader1
        Me.TriggerMenu.IsOpen = True
    End Sub
    ''' <summary>
    ''' The keys of SourceInItems become the column names in their given order; the grid's columns
    ''' are cleared so displaygriditems rebuilds them.
    ''' </summary>
    Public Sub OnColumnConfigureCommit(i As ItemInOrOutManager) Implements IColumnConfigure.OnColumnConfigureCommit
        Columns.Clear()
        For Each d In i.SourceInItems
            Columns.Add(New DataColumn(d.Key))
        Next
        Me.DataGrid1.Columns.Clear()
        displaygriditems()
    End Sub

    Friend Sub AddQuote(s As String)
        ' A quote built from symbol text is marked PendingApproval before following the same path
        ' as any other added quote.
        Dim q As New Quote(s)
        q.PendingApproval = True
        AddQuote(q)
    End Sub
    ''' <summary>
    ''' Order: the before-event, then listing and subscribing, then the grid refresh, then the
    ''' complete event.
    ''' </summary>
    Friend Sub AddQuote(q As Quote)
        RaiseEvent OnBeforeAddQuote(q)
        AddToList(q)

        displaygriditems()
        RaiseEvent OnAddQuoteComplete(q)

    End Sub

    Private Sub SymbolLinkHeader1_OnLinkNotificationDestination(sender As Object, l As LinkDataRouter) Handles SymbolLinkHeader1.OnLinkNotificationDestination
        ' IQuote is tested first, so an object that is both IQuote and Quote is read through its
        ' Quote property; a failed conversion is ignored.
        If TypeOf (l.Data) Is Quote OrElse TypeOf (l.Data) Is IQuote OrElse TypeOf (l.Data) Is IConvertToQuote Then
            Try
                Dim Q As Quote = Nothing
                If TypeOf (l.Data) Is IQuote Then
                    Q = CType(l.Data, IQuote).Quote
                ElseIf TypeOf (l.Data) Is Quote Then : Q = l.Data
                ElseIf TypeOf (l.Data) Is IConvertToQuote Then : Q = CType(l.Data, IConvertToQuote).ConvertToQuote
                End If

                SymbolLinkHeader1.QuoteEntry.SetSymbol(Q)
            Catch
            End Try
        End If
    End Sub

    Private Sub SymbolLinkHeader1_RemoveButtonClicked() Handles SymbolLinkHeader1.OnRemoveButtonClicked
        RemoveQuotefromdg()
    End Sub

    Private Sub SymbolLinkHeader1_OnSymbolChange(q As Quote) Handles SymbolLinkHeader1.OnSymbolChange
        ' A symbol chosen in the header is added to this list.
        AddQuote(q)
    End Sub

    Private Sub DataGrid1_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles DataGrid1.MouseLeftButtonDown
        ' DataContext is read late-bound from the clicked element; clicks on anything that is not
        ' a BaseAbstract, such as headers or empty space, are ignored.
        If TypeOf (e.OriginalSource.DataContext) IsNot BaseAbstract Then Exit Sub

        Try
            ' A BaseAbstract that is not a Quote makes the cast throw, and the catch ignores the
            ' click.
            dragdropQuote = CType(e.OriginalSource.DataContext, Quote)
            If dragdropQuote IsNot Nothing Then
                SymbolLinkHeader1.SendLink(dragdropQuote)
            End If
        Catch
        End Try
    End Sub

    Private disposedValue As Boolean
    ''' <summary>
    ''' With disposing True, it detaches the grid, filter and source from the shared pools,
    ''' unsubscribes this GUID from the quotes and top-list pools, and empties the visual tree.
    ''' disposedValue makes a second call do nothing. ListOfQuotes is set to Nothing, so members
    ''' using it must not be called afterwards.
    ''' </summary>
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                dragdropQuote = Nothing
                SymbolLinkHeader1.Dispose()
                ControlsStack.Children.Clear()
                ' A new delegate for the same method and instance compares equal to the one added
                ' in the constructor, so this removes that handler.
                DataGrid1.RemoveHandler(ListView.MouseLeftButtonDownEvent, New Input.MouseButtonEventHandler(AddressOf DataGrid1_MouseLeftButtonDown))
                Me.DataGrid1.ItemsSource = Nothing
                If cvsDataGrid1.View IsNot Nothing Then cvsDataGrid1.View.Filter = Nothing
                cvsDataGrid1.Source = Nothing
                GetMaster.DataManager.PoolOfQuotes.UnSubscribe(Me.ItemGUID)
                GetMaster.DataManager.Pools(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Equity_Top_List_Request).UnSubscribe(Me.ItemGUID)
                ListOfQuotes.Clear()
                ListOfQuotes = Nothing
                datagridweakreference = Nothing
                cvsweakreference = Nothing
                LayoutRoot.Children.Clear()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub GridLayoutManager_BeforeAddBindedColumns(DataGrid As DataGrid, Bindargument As GridManagerColumnBindArgument, ByRef iscancelled As Boolean) Handles gm.BeforeAddBindedColumns
        ' iscancelled is ByRef so Attach_Quote_Templates can cancel the default column binding.
        GridManager.Attach_Quote_Templates(DataGrid, Bindargument, iscancelled)
    End Sub
    ''' <summary>
    ''' Each quote is unsubscribed under this GUID before the list is emptied.
    ''' </summary>
    Public Sub ClearAllQuotes()
        For Each q As Quote In ListOfQuotes
            GetMaster.DataManager.UnSubscribe(q, Me.ItemGUID)
        Next
        Me.ListOfQuotes.Clear()
    End Sub
    ''' <summary>
    ''' Rebuilds the columns from plain names; the grid's columns are cleared so displaygriditems
    ''' applies the new ones.
    ''' </summary>
    Public Sub SetColumns(l As List(Of String))
        Columns.Clear()
        For Each c In l
            Columns.Add(New DataColumn(c))
        Next
        Me.DataGrid1.Columns.Clear()
        displaygriditems()
    End Sub

    ''' <summary>
    ''' Widths apply by position up to the shorter count: with 5 grid columns and 3 widths, only the
    ''' first three change. It does nothing before the grid has columns, and a width that fails is
    ''' skipped.
    ''' </summary>
    Public Sub SetColumnWidth(l As List(Of Integer))
        If Me.DataGrid1.Columns.Count = 0 Then Exit Sub

        Dim i As Integer = Math.Min(Me.DataGrid1.Columns.Count, l.Count)
        For c As Integer = 0 To i - 1
            Try
                Me.DataGrid1.Columns(c).Width = l(c)
            Catch
            End Try
        Next
    End Sub

    Public Function Save() As XElement Implements ISaveLoad.Save
        ' The root element is named with this type's full name, and the layout is written inside
        ' it.
        Save = BaseAbstract.CreateNewByName(Me.GetType().FullName)
        SaveLayout(Save)
    End Function

    ''' <summary>
    ''' Passes the element to LoadLayout without checking its root name.
    ''' </summary>
    Public Sub Load(e As XElement) Implements ISaveLoad.Load
        LoadLayout(e)
    End Sub
    ''' <summary>
    ''' The only filter, so its index 0 is the only case SaveExport handles.
    ''' </summary>
    Public Function GetExportFilters() As List(Of DialogFilter) Implements IExport.GetExportFilters
        GetExportFilters = New List(Of DialogFilter)
        GetExportFilters.Add(New DialogFilter("*.ids_WatchList", "garleDor Watch List"))
    End Function
    Public Function SaveExport(Index As Integer, Path As String, f As List(Of DialogFilter)) As Boolean Implements IExport.SaveExport

        ' Any other index leaves the result at its default, False.
        Select Case Index
            Case 0
                SaveExport = GetMaster.Applications.IO.SaveDirect(Me.Save, Path)
        End Select

    End Function

End Class
