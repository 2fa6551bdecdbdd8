' Lets the user find a product and then pick an option contract on it, working through shared data
' pools that another component fills in response to requests. Set_Display builds the grids and
' binds the product grid to the shared lookup pool. Typing or changing the security type sends a
' product request. Clicking a row turns it into a Quote and, unless it is an index, requests
' expiration dates, which fill ComboBox2 when the pool finishes updating. Choosing an expiration
' or a calendar date requests strikes that refill OptionChainGrid, and checking a Call or Put
' radio sets the final Quote. Each request and temporary item is tagged with ItemGUID, so Dispose
' removes this dialog's data from the shared pools.
Imports System.Collections.Specialized
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports garleDor.Abstracts
Imports garleDor.Data.DataContainers
Imports garleDor.Interfaces
Imports garleDor.Services.CommData

Public NotInheritable Class ProductLookUp_Dialog
    Implements IQuote, ISubscribe, IDisposable

    Public Event OnSingleClickSelection()
    ''' <summary>
    ''' Given a new Guid in Set_Display and used as the DataOwnerKey of every request this dialog
    ''' sends, so RemoveDataKeys and Dispose remove only this dialog's option data from the shared
    ''' pools.
    ''' </summary>
    Public Property ItemGUID As String Implements ISubscribe.ItemGUID

    Private Sub Dialog_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
        Set_Display()
        Topmost = True
    End Sub

    ''' <summary>
    ''' Created in code rather than XAML, so Set_Display adds it to ProductGridStack and attaches
    ''' its mouse handler by hand.
    ''' </summary>
    Private WithEvents ProductsGrid As DataGrid = New DataGrid()

    Dim ProductLookup_dataSource As CollectionViewSource = New CollectionViewSource()
    Dim Option_dataSource As CollectionViewSource = New CollectionViewSource()

    Private WithEvents QuoteView1 As QuoteView = New QuoteView()
    Private Sub DisplayOK(visible As Boolean)
        btnOK.IsEnabled = visible
    End Sub

    Enum ENumDisplayMode
        Stocks
        Options
        Both
    End Enum

    ''' <summary>
    ''' Options is chosen here when the search tab is collapsed; WorkspaceTabs_SelectionChanged then
    ''' switches between Stocks and Options.
    ''' </summary>
    Private _displayMode As ENumDisplayMode = ENumDisplayMode.Stocks

    Property DisplayMode As ENumDisplayMode
        Get
            Return _displayMode
        End Get
        Set(value As ENumDisplayMode)
            _displayMode = value
        End Set
    End Property

    Dim _wrProductLookUpGrid As WeakReference
    Dim _wrOptionChainGrid As WeakReference

    ''' <summary>
    ''' Grids built from explicit columns, with the first column frozen so it stays visible while
    ''' scrolling sideways.
    ''' </summary>
    Private Sub SetGridDefaults(dg As DataGrid)
        With dg
            .ItemsSource = Nothing
            .GridLinesVisibility = DataGridGridLinesVisibility.All
            .FrozenColumnCount = 1
            .AutoGenerateColumns = False
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
            .HeadersVisibility = DataGridHeadersVisibility.Column
            .Height = 270
        End With
    End Sub

    Private Sub Set_Display()
        TabProductSearch.Visibility = Visibility.Collapsed

        DatePicker1.Visibility = MasterHolder.GetMaster.PrimaryProvider.SupportsOptionSelectionViaCalendarToo.ToVisibilityCollasped

        ItemGUID = Guid.NewGuid().ToString

        ProductGridStack.Children.Add(ProductsGrid)
        ' DataGrid marks MouseLeftButtonDown as handled while it selects a row, so the handler is
        ' registered with handledEventsToo set to True to still receive the click.
        ProductsGrid.AddHandler(UIElement.MouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf ProductsGrid_MouseLeftButtonDown), True)

        SetGridDefaults(ProductsGrid)
        SetGridDefaults(OptionChainGrid)

        MasterHolder.GetMaster.DataManager.CleanUpProductLookUpData()

        ComboBox1.Items.Clear()
        Dim cbItem = New ComboBoxItem()
        Dim Securitytype As ProductLookUp.EnumSecurityType

        For Each produItem As FieldInfo In UIHelper.GetEnumerator(ProductLookUp.EnumSecurityType.na.GetType())
            ' Securitytype holds the enum's default value, so its GetType gives the enum type that
            ' each field name is parsed against.
            Securitytype = CType([Enum].Parse(Securitytype.GetType(), produItem.Name, False), ProductLookUp.EnumSecurityType)
            cbItem = New ComboBoxItem()
            cbItem.Tag = Securitytype

            Select Case Securitytype
                Case ProductLookUp.EnumSecurityType.EQ
                    cbItem.Content = "Stock"
                Case ProductLookUp.EnumSecurityType.INDX
                    cbItem.Content = "Index"
                Case Else
            End Select
            ' Only EQ and INDX get a caption, so only Stock and Index appear in the list and every
            ' other security type is skipped.
            If Not cbItem.Content Is Nothing Then
                ComboBox1.Items.Add(cbItem)
            End If
        Next

        ComboBox1.SelectedIndex = 0

        GridManager.SetStyle(ProductsGrid)

        Dim dataItem As New ProductLookUp()

        Dim Column As New DataGridTextColumn

        For Each column_Names In dataItem.GetDefaultColumns()
            Column = New DataGridTextColumn()

            With Column
                .Header = dataItem.GetPropertyDisplayName(column_Names)
                ' Each column binds by the property's real name, while the header uses its display
                ' name.
                .Binding = New Binding(dataItem.GetPropertyInfo(column_Names).Name)
                .IsReadOnly = True
            End With

            ProductsGrid.Columns.Add(Column)
        Next

        _wrOptionChainGrid = New WeakReference(OptionChainGrid)
        _wrProductLookUpGrid = New WeakReference(ProductsGrid)

        ' The grid views the shared pool's Items, so results the data manager adds for a request
        ' show up without rebinding.
        ProductLookup_dataSource.Source = MasterHolder.GetMaster.DataManager.PoolOfProductLookUp.Items
        ProductsGrid.ItemsSource = ProductLookup_dataSource.View

        ' TabProductSearch was collapsed at the start of this method, so this branch runs and the
        ' dialog opens on the options tab.
        If TabProductSearch.Visibility = Visibility.Collapsed Then
            DisplayMode = ENumDisplayMode.Options
            WorkspaceTabs.SelectedIndex = 1
        End If


        ' Set after SetGridDefaults so the option chain grid ends up shorter than the 270 set
        ' there.
        OptionChainGrid.Height = 220
    End Sub

    Public Event OnQuoteChanged As IQuote.OnQuoteChangedEventHandler Implements IQuote.OnQuoteChanged

    Private _currentQuote As Quote = New Quote()

    ''' <summary>
    ''' The setter raises OnQuoteChanged on every assignment, including Nothing from
    ''' BindToContainer, so listeners must handle a missing quote.
    ''' </summary>
    Public Property Quote As Quote Implements IQuote.Quote
        Get
            Return _currentQuote
        End Get
        Set(value As Quote)
            _currentQuote = value
            RaiseEvent OnQuoteChanged(value)
        End Set
    End Property

    ''' <summary>
    ''' Removes option chain requests and results owned by this dialog; called before loading a new
    ''' set of strikes and again on Dispose.
    ''' </summary>
    Public Sub RemoveDataKeys()
        Dim DM As DataPoolManager = MasterHolder.GetMaster.DataManager

        DM.PoolOfOptionChainRequest.RemoveItemsByDataOwnerKey(ItemGUID)
        DM.PoolOfOptionChain.RemoveItemsByDataOwnerKey(ItemGUID)

        DM = Nothing

    End Sub

    Dim WithEvents OptionChainDataSource1 As OptionChainDataSource = New OptionChainDataSource()
    ''' <summary>
    ''' Raised when OptionChainDataSource1 finishes a batch; the work goes through Dispatcher.Invoke
    ''' so the grid is touched on the UI thread.
    ''' </summary>
    Private Sub OptionChainDataSource1_OnCollectionChangedEndUpdate(sender As Object, e As NotifyCollectionChangedEventArgs) Handles OptionChainDataSource1.OnCollectionChangedEndUpdate
        Me.Dispatcher.Invoke(Sub()
                                 OptionChainDataSource1.UnBind()


                                 Dim DM As DataPoolManager = MasterHolder.GetMaster.DataManager

                                 DM.PoolOfOptionChainRequest.RemoveItemsByDataOwnerKey(ItemGUID)
                                 DM = Nothing

                                 OptionChainDataSource1.UpdateData(MasterHolder.GetMaster.DataManager.PoolOfOptionChain)

                                 ' The source is attached only once, and later updates reach the
                                 ' grid through the same source.
                                 If OptionChainGrid.ItemsSource Is Nothing Then
                                     OptionChainGrid.ItemsSource = OptionChainDataSource1.DataSource.Source
                                 End If

                                 OptionChainGrid.Visibility = Visibility.Visible

                                 ' A single space is not treated as empty by Set_QuoteMessage, so
                                 ' the quote panel stays visible but blank.
                                 Set_QuoteMessage(" ")
                             End Sub)
    End Sub

    Private WithEvents OptionsExpirations As CollectionViewSource = New CollectionViewSource()

    Private Sub FillOptionsExpirations(sender As Object, e As NotifyCollectionChangedEventArgs)

        Me.Dispatcher.Invoke(Sub() FillOptionsExpirations_Thread(sender, e))

    End Sub
    Private Sub FillOptionsExpirations_Thread(sender As Object, e As NotifyCollectionChangedEventArgs)
        ' One-shot subscription: the handler detaches on the first completed update, so later
        ' changes to the expiration pool do not refill ComboBox2.
        RemoveHandler MasterHolder.GetMaster.DataManager.PoolOfOptionExpiredates.Items.CollectionChangedEndUpdate, AddressOf FillOptionsExpirations
        Set_QuoteMessage(Nothing)

        If OptionSearch.Text = Nothing Then
            Exit Sub
        End If

        ' _filter is set to Nothing by Dispose, so a late update after disposal stops here.
        If _filter Is Nothing Then Exit Sub

        ComboBox2.Items.Clear()
        Set_QuoteMessage("Loading dates...")

        Dim _quote = New OptionChainSuperBase()
        _quote.symbol = OptionSearch.Text.Trim()

        _filter.Clear()

        _filter.Add(_quote)

        ' The view filter is attached only once and reads _filter on each Refresh, so swapping its
        ' content below is enough to filter for a new symbol.
        If OptionsExpirations.Source Is Nothing Then
            OptionsExpirations.Source = MasterHolder.GetMaster.DataManager.PoolOfOptionExpiredates.Items

            OptionsExpirations.View.Filter = AddressOf _filter.FilterByUnderLier
        End If

        Dim comboboxitem = New ComboBoxItem()
        OptionsExpirations.View.Refresh()
        For Each item In OptionsExpirations.View

            comboboxitem = New ComboBoxItem()

            comboboxitem.Content = CType(item, OptionChainExpirationDate).GetDateDisplay()
            comboboxitem.Tag = item
            ComboBox2.Items.Add(comboboxitem)
        Next

        ' A "Select" entry with an empty expiration is put at index 0 and selected;
        ' ComboBox2_SelectionChanged ignores index 0, so no strikes load until a real date is
        ' picked.
        If ComboBox2.Items.Count > 0 Then
            comboboxitem = New ComboBoxItem()
            comboboxitem.Content = "Select"
            comboboxitem.Tag = New OptionChainExpirationDate
            ComboBox2.Items.Insert(0, comboboxitem)

            ComboBox2.SelectedIndex = 0
            Set_QuoteMessage(Nothing)

            Dim OptionQuote = New Quote()
            OptionQuote.symbol = _quote.symbol
            OptionQuote.type = OptionChainSuperBase.EnumType.Option

            ' Binding the quote view leads to OnUpdateView, which replaces the message with the
            ' company name.
            QuoteView1.Bind(OptionQuote)

        Else
            Set_QuoteMessage("No Options Exist")
        End If

    End Sub

    ''' <summary>
    ''' Holds a single OptionChainSuperBase carrying the searched symbol, used as the expiration
    ''' view filter.
    ''' </summary>
    Dim _filter As New BaseFilter

    Private Sub FindOptionsExpirations()

        If OptionSearch.Text = Nothing Then
            Exit Sub
        End If

        ' Empty text also counts as Nothing in this comparison, so a blank box sends no request.
        DisplayOK(False)

        ComboBox2.Items.Clear()

        StackQuote.Visibility = Visibility.Visible
        Set_QuoteMessage($"Loading '{OptionSearch.Text.ToUpper}' expirations...")

        Dim request As OptionChainExpirationDateRequest = New OptionChainExpirationDateRequest()

        With request
            .symbol = OptionSearch.Text.ToUpper().Trim()
            .IsTempData = True
            .DataOwnerKey = ItemGUID
        End With

        ' The handler is attached before the request is added so a quick completion is not missed.
        AddHandler MasterHolder.GetMaster.DataManager.PoolOfOptionExpiredates.Items.CollectionChangedEndUpdate, AddressOf FillOptionsExpirations

        MasterHolder.GetMaster.DataManager.Pools(DataPoolManager.EnumServicesSubTypes.OptionExpiredatesRequest).AddIfNotExist(request, ItemGUID)

    End Sub
    ''' <summary>
    ''' Runs on every keystroke and type change. It clears both product lookup pools for all owners,
    ''' so only the latest search's results remain. Any exception, for example with no selected
    ''' type, is swallowed and no request is sent.
    ''' </summary>
    Private Sub FindProducts()
        DisplayOK(False)
        Dim findProductLookup = New ProductLookUpRequest()
        Dim dm As DataPoolManager

        Try
            findProductLookup.company = SymbolSearch.Text
            findProductLookup.Type = CType(CType(ComboBox1.SelectedItem, ComboBoxItem).Tag, ProductLookUp.EnumSecurityType)

            dm = MasterHolder.GetMaster.DataManager
            dm.PoolOfProductLookUpRequest.Items.Clear()
            dm.PoolOfProductLookUp.Items.Clear()

            dm.AddToRequest(findProductLookup, ItemGUID)

            dm = Nothing
        Catch
        End Try

    End Sub

    Private Sub SymbolSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles SymbolSearch.TextChanged
        FindProducts()
    End Sub

    Private Sub ProductsGrid_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

        If ProductsGrid.SelectedItem Is Nothing Then Exit Sub

        Dim item = CType(ProductsGrid.SelectedItem, ProductLookUp)


        Quote = item.ConvertToQuote()

        Try
            ' Expirations are requested only when neither the clicked quote nor the selected
            ' security type is an index; an exception from the cast is caught and skipped.
            If (Quote.type <> Quote.EnumType.INDX And Not CType(ComboBox1.SelectedItem, ComboBoxItem).Tag = ProductLookUp.EnumSecurityType.INDX) Then
                OptionSearch.Text = Quote.symbol
                FindOptionsExpirations()
            End If
        Catch ex As Exception

        End Try

        If e.ClickCount = 1 Then
            RaiseEvent OnSingleClickSelection()
        End If

        DisplayOK(Not ProductsGrid.SelectedItem Is Nothing)
    End Sub

    Private Sub ComboBox1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComboBox1.SelectionChanged
        FindProducts()
    End Sub

    Private Sub ComboBox2_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComboBox2.SelectionChanged
        If ComboBox2.SelectedItem Is Nothing Then Exit Sub
        ' Index 0 is the "Select" placeholder, so only real expirations trigger a strike load.
        If ComboBox2.SelectedIndex <= 0 Then Exit Sub
        BindToContainer(CType(ComboBox2.SelectedItem.tag, OptionChainExpirationDate).GetExpiration())
    End Sub

    Private Sub OptionSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles OptionSearch.KeyDown
        If e.Key = Key.Enter Then
            FindOptionsExpirations()
        End If
    End Sub

    Private Sub ProductLookUpPanel_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        DisplayOK(False)
        StackQuote.Visibility = Visibility.Collapsed
    End Sub

    Private Sub WorkspaceTabs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles WorkspaceTabs.SelectionChanged
        ' Tab 0 means Stocks and any other tab Options; the shown option chain is dropped and OK
        ' is disabled until a new choice is made.
        _displayMode = If(WorkspaceTabs.SelectedIndex = 0, ENumDisplayMode.Stocks, ENumDisplayMode.Options)

        OptionChainDataSource1.DataSource.Source = Nothing

        DisplayOK(False)

    End Sub


    ''' <summary>
    ''' Shows the company name once QuoteView1 has updated for the bound option quote.
    ''' </summary>
    Private Sub SetEventBase(quote As Quote) Handles QuoteView1.OnUpdateView
        Set_QuoteMessage(quote.companyName)
    End Sub


    ''' <summary>
    ''' Each radio button's DataContext is its OptionChain row. A Tag of "Call" picks a call, and
    ''' any other Tag picks a put. The row is stamped with the searched symbol and then converted.
    ''' OnQuoteChanged fires before ApplyFinalSettings runs.
    ''' </summary>
    Private Sub OnRadioChecked(sender As Object, e As RoutedEventArgs)

        Dim OptionSelected = CType(CType(sender, RadioButton).DataContext, OptionChain)

        OptionSelected.OptionType = If(CType(sender, RadioButton).Tag = "Call", OptionChain.EnumchainType.call, OptionChain.EnumchainType.put)
        OptionSelected.symbol = OptionSearch.Text

        Quote = OptionSelected.ConvertToQuote()
        Quote.ApplyFinalSettings()

        DisplayOK(True)

    End Sub

#Region "IDisposable Support"
    Private _disposed As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Clears the product lookup pools and every pool item owned by ItemGUID. The expiration
    ''' handler is detached in case no reply ever came, and the filter is unhooked from the view
    ''' before its source is dropped. _disposed makes repeated calls do nothing.
    ''' </summary>
    Protected Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                MasterHolder.GetMaster.DataManager.PoolOfProductLookUpRequest.Items.Clear()
                MasterHolder.GetMaster.DataManager.PoolOfProductLookUp.Items.Clear()

                RemoveHandler MasterHolder.GetMaster.DataManager.PoolOfOptionExpiredates.Items.CollectionChangedEndUpdate, AddressOf FillOptionsExpirations
                MasterHolder.GetMaster.DataManager.PoolOfOptionExpiredates.RemoveItemsByDataOwnerKey(ItemGUID)

                RemoveDataKeys()

                _filter.Clear()

                If OptionsExpirations.View IsNot Nothing Then
                    OptionsExpirations.View.Filter = Nothing
                End If

                OptionsExpirations.Source = Nothing

                OptionChainDataSource1.Dispose()
                OptionChainDataSource1 = Nothing

                ProductsGrid = Nothing

                _filter = Nothing
            End If

        End If
        _disposed = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Private Sub btnSearchOptionExpiration_Click(sender As Object, e As RoutedEventArgs) Handles btnSearchOptionExpiration.Click
        FindOptionsExpirations()
    End Sub

    ''' <summary>
    ''' Nothing or an empty string collapses both the title and its panel; any other text, even a
    ''' single space, shows them.
    ''' </summary>
    Private Sub Set_QuoteMessage(msg As String)
        QuoteTitle.Text = If(msg = Nothing, " ", msg)
        QuoteTitle.Visibility = If(msg = Nothing, Visibility.Collapsed, Visibility.Visible)
        StackQuote.Visibility = QuoteTitle.Visibility
    End Sub

    ''' <summary>
    ''' The date picker is visible only when the primary provider supports choosing options by
    ''' calendar, and any chosen date is sent as the expiration.
    ''' </summary>
    Private Sub DatePicker1_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs) Handles DatePicker1.SelectedDateChanged
        If DatePicker1.SelectedDate.HasValue Then BindToContainer(DatePicker1.SelectedDate.Value)
    End Sub
    ''' <summary>
    ''' Clears the previous chain and the current Quote, raising OnQuoteChanged with Nothing. It
    ''' then asks for call strikes only for the date, and the grid refreshes when
    ''' OptionChainDataSource1 raises OnCollectionChangedEndUpdate. Call or put is decided later by
    ''' OnRadioChecked.
    ''' </summary>
    Private Sub BindToContainer(myDate As Date)

        If OptionSearch.Text = Nothing Then
            MessageBox.Show("Please add symbol to search options chains.")
            Exit Sub
        End If

        Set_QuoteMessage($"Loading '{OptionSearch.Text}' strikes...")

        RemoveDataKeys()

        Quote = Nothing
        DataContext = Nothing

        Dim request As OptionChainRequest = New OptionChainRequest()

        With request
            .IsTempData = True
            .DataOwnerKey = ItemGUID
            .SetExpiration(myDate)
            .symbol = OptionSearch.Text
            .optiontype = OptionChain.EnumchainType.call
            .RequiresStrikesOnly = True
        End With

        OptionChainDataSource1.FilterByTypeAndExpiration(MasterHolder.GetMaster.DataManager, request)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        DialogResult = True
        Close()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

End Class
