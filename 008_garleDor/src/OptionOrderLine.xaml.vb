' A WPF user control that edits one leg of a multi-leg order, either a stock leg or an option leg,
' and builds the resulting order on demand through the Order property. Setup applies a leg
' configuration. A symbol then arrives through NotifyGlobalQuoteChange or the embedded quote entry
' and starts an expiration-date request; its reply fills the expiration combo, and choosing an
' expiration starts an option-chain request whose reply fills the strike combo. Changes are
' reported with Manager.NotifyDataChanged, and the Manager's OnDataChanged event lets other lines
' copy or transform the changed value when their configuration marks that field as dependent on
' this line's OrderIndex. Manager.IsBusy and _isLoading keep values set by code from being
' reported again.
Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Markup
Imports System.Windows.Media

Partial Public NotInheritable Class OptionOrderLine
    Inherits UserControl
    Implements Interfaces.ICreateOrders
    Implements Interfaces.ILayout, Interfaces.ISubscribe, IDisposable

    ''' <summary>
    ''' The XAML tree must exist before InitControlls runs, because it walks LayoutRoot and
    ''' configures WatchListView1; it also assigns the ItemGUID that later tags this line's pool
    ''' requests.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        InitControlls()
    End Sub
    'LAYOUT
#Region "LOAD LAYOUT"
    ''' <summary>
    ''' This line reports its own changes through Manager.NotifyDataChanged and reacts to changes
    ''' through the Manager's OnDataChanged event; Manager.IsBusy is the flag that mutes change
    ''' handlers while values are applied by code.
    ''' </summary>
    Public WithEvents Manager As New Abstracts.OptionOrderLineManager
    ''' <summary>
    ''' True while a configuration is being applied; IsBusy and the OnDataChanged handler both check
    ''' it, so combo changes made during setup are neither reported nor acted on.
    ''' </summary>
    Dim _isLoading As Boolean

    ''' <summary>
    ''' Raised through RaiseRedraw after this line applies a change, whether its own or one taken
    ''' from another line, passing itself so listeners can read Order again.
    ''' </summary>
    Public Event OnOrderChanged(ByVal e As OptionOrderLine)

    ''' <summary>
    ''' These Friend accessors let another line read this line's combos when it runs
    ''' SetupExpiration, SetupStrike, SetupPutCallType or SetupOrderActionType with this line as
    ''' sourceLine.
    ''' </summary>
    Friend ReadOnly Property ExpirationCombo As ComboBox
        Get
            Return OptionExpiration
        End Get
    End Property
    Friend ReadOnly Property StrikeCombo As ComboBox
        Get
            Return OptionStrike
        End Get
    End Property
    Friend ReadOnly Property OrderActionCombo As ComboBox
        Get
            Return OrderAction
        End Get
    End Property
    Friend ReadOnly Property OptionsTypeCombo As ComboBox
        Get
            Return OptionType
        End Get
    End Property

    ''' <summary>
    ''' loadlayout from xml
    ''' </summary>
    ''' <param name="e"></param>
    Public Sub LoadLayout(e As System.Xml.Linq.XElement) Implements Interfaces.ILayout.LoadLayout
        ' Setup clears _isLoading itself before it returns, so this outer flag mainly covers the
        ' lookup and object creation; the assignment after the Try block clears the flag even when
        ' an exception is swallowed.
        _isLoading = True
        Try


            'create a new configuration
            Dim EL As Xml.Linq.XElement = Abstracts.SuperSubBaseAbstract.GetLoadByKey(e, "LegConfiguration")
            ' An element without a LegConfiguration entry applies nothing, and the control keeps
            ' whatever configuration it already had.
            If EL IsNot Nothing Then
                ' Setup stores a Copy of the created configuration, so the object built here is
                ' not kept by this line.
                Setup(Abstracts.OptionConfigurationLegBase.CreateObjectInstance(EL))
            End If

        Catch ex As Exception

        End Try
        _isLoading = False
    End Sub
    Private _guid As String
    ''' <summary>
    ''' Writes under the same LegConfiguration key that LoadLayout reads, so a save followed by a
    ''' load restores the leg; it requires Setup to have run first, because _OptionConfiguration is
    ''' Nothing until then.
    ''' </summary>
    Public Sub SaveLayout(e As System.Xml.Linq.XElement) Implements Interfaces.ILayout.SaveLayout
        Abstracts.SuperSubBaseAbstract.SaveToByKey(e, "LegConfiguration", _OptionConfiguration.Save)

    End Sub

    ''' <summary>
    ''' Owner key for this line's entries in the data-manager pools; RemoveDataKeys and Dispose
    ''' remove pool items by this key, so items added under an earlier key are not removed after it
    ''' changes.
    ''' </summary>
    Public Property ItemGUID As String Implements Interfaces.ISubscribe.ItemGUID
        Get
            Return _guid
        End Get
        Set(value As String)
            _guid = value
        End Set
    End Property

#End Region

#Region "DISPOSE"
    Dim _IsDisposed As Boolean
    ''' <summary>
    ''' The _IsDisposed flag makes every call after the first a no-op.
    ''' </summary>
    Protected Sub Dispose(disposing As Boolean)
        If Not Me._IsDisposed Then
            If disposing Then
                'remove any references to any data in the pool
                With MasterHolder.GetMaster.DataManager
                    .PoolOfProductLookUpRequest.RemoveItemsByDataOwnerKey(ItemGUID)
                    .PoolOfProductLookUp.RemoveItemsByDataOwnerKey(ItemGUID)
                End With
                ' FillOptionsExpirationsOnThread removes this handler only when a reply is
                ' processed, so it is detached here as well in case an expiration request is still
                ' outstanding.
                RemoveHandler MasterHolder.GetMaster.DataManager.PoolOfOptionExpiredates.Items.CollectionChangedEndUpdate, AddressOf FillOptionsExpirations
                RemoveDataKeys()
                _baseFilter.Clear()
                ' The view's filter is cleared before Source is released; it points at
                ' _baseFilter.FilterByUnderLier, and _baseFilter is set to Nothing a few lines
                ' below.
                If OptionsExpirations.View IsNot Nothing Then OptionsExpirations.View.Filter = Nothing
                OptionsExpirations.Source = Nothing
                ' After this block the chain data source, filter, Manager, configuration and key
                ' are all Nothing, so Setup, Order and the change handlers must not be used on a
                ' disposed line.
                OptionChainDataSource1.Dispose()
                OptionChainDataSource1 = Nothing
                _baseFilter = Nothing
                Manager = Nothing
                _OptionConfiguration = Nothing
                ItemGUID = Nothing
            End If
            Me._IsDisposed = True
        End If
    End Sub

    ''' <summary>
    ''' Runs the full cleanup and then calls GC.SuppressFinalize, so the garbage collector skips
    ''' finalization for this object.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


#Region "OPTION STRATEGIES"
    ''' <summary>
    ''' Private copy of the leg configuration made by Setup; its ConditionGroup selects stock or
    ''' option behavior everywhere, and its *_Source, *_Dependency_Index and *_Behavior values
    ''' decide how this line follows another line.
    ''' </summary>
    Private _OptionConfiguration As Abstracts.OptionConfigurationLegBase
    ''' <summary>
    ''' The quote this line builds from the chosen symbol, expiration, strike and put/call type;
    ''' Order serializes it, and Setup(Quote) shows a separate instance of it in the watch list.
    ''' </summary>
    Private _LineQuote As New Abstracts.Quote
    'add an option configuration to a line
    Public Sub Setup(ByVal e As Abstracts.OptionConfigurationLegBase)
        ' _isLoading stays True for the whole method, so filling and clearing combos during setup
        ' sends no change notifications and the OnDataChanged handler ignores other lines.
        _isLoading = True
        'SET THE MODEL
        _OptionConfiguration = e.Copy()

        ' From here on _OptionConfiguration holds a copy, so later edits to the caller's object do
        ' not reach this line; the layout flags below are still read from e, which has the same
        ' values at this point.
        WatchListView1.ShowGridHeader = Windows.Controls.DataGridHeadersVisibility.None
        'set default columns
        WatchListView1.SetColumns(GetDefaultColumns)

        'set width of columns qty, last, $, %
        WatchListView1.SetColumnWidth(GetDefaultColumnWidths)
        ' Dispatches on the configuration type to the overload that sets the title and icon and,
        ' for stock legs, collapses option-only controls; any other ConditionGroup applies neither
        ' overload.
        Select Case e.ConditionGroup
            Case Abstracts.OptionConfigurationLegBase.EnumOptionConfigurationType.enum_OptionConfiguration_Option_Leg
                Setup(CType(e, Abstracts.OptionConfigurationLegOption))
            Case Abstracts.OptionConfigurationLegBase.EnumOptionConfigurationType.enum_OptionConfiguration_Stock_Leg
                Setup(CType(e, Abstracts.OptionConfigurationLegStock))
        End Select

        QuoteEntry1.ProductLookUpButton.Margin = New Thickness(2, 0, 0, 0)

        QuoteEntry1.ShowMulitpleSymbolSelector = Visibility.Hidden
        ' The symbol entry and its label are shown only when the leg does not follow the global
        ' symbol; otherwise the symbol arrives through NotifyGlobalQuoteChange.
        QuoteEntry1.Visibility = UIHelper.ToVisibilityCollasped(Not e.Use_Global_Symbol)
        LabelSymbol.Visibility = QuoteEntry1.Visibility
        ' Without a header, the title and header rows collapse to zero height. With one, the watch
        ' list spans rows 0 to 2 at a fixed height of 44 and is bottom-aligned, so its column
        ' header sits above the single quote row.
        If Not e.ShowHeader Then
            RowTitle.Height = New GridLength(0)
            RowHeader.Height = New GridLength(0)
            WatchListView1.ShowGridHeader = Windows.Controls.DataGridHeadersVisibility.None
        Else
            WatchListView1.ShowGridHeader = Windows.Controls.DataGridHeadersVisibility.Column
            Grid.SetRow(WatchListView1, 0)
            Grid.SetRowSpan(WatchListView1, 3)
            WatchListView1.Height = 44

            WatchListView1.VerticalAlignment = Windows.VerticalAlignment.Bottom
        End If
        If e.HideSymbolColumn Then
            ColSymbol.Width = New GridLength(0)
        End If

        ' Only stock legs accept a typed symbol. Option legs get their contract from the
        ' expiration, strike and type combos, so the option symbol lookup is hidden for them too.
        QuoteEntry1.InputEnabled = e.ConditionGroup = Abstracts.OptionConfigurationLegBase.EnumOptionConfigurationType.enum_OptionConfiguration_Stock_Leg
        QuoteEntry1.ShowOptionsSymbolLookUp = UIHelper.ToVisibilityCollasped(QuoteEntry1.InputEnabled)
        ' Must run after _OptionConfiguration is set, because the list of order actions depends on
        ' ConditionGroup.
        LoadOptionOrderLine()

        'disable controls if a dependency exist, dependent values

        QuoteEntry1.IsEnabled = _OptionConfiguration.Symbol_Source <> Abstracts.OptionConfigurationLegRuleBase.EnumSourceDependency.Dependent
        ' A field whose source is Dependent is filled from another line by the OnDataChanged
        ' handler, so its input is disabled here; inputs with any other source stay editable. The
        ' symbol entry follows the same rule.
        OrderAction.IsEnabled = _OptionConfiguration.Order_Type_Source <> Abstracts.OptionConfigurationLegRuleBase.EnumSourceDependency.Dependent
        Quantity.IsEnabled = _OptionConfiguration.Quantity_Source <> Abstracts.OptionConfigurationLegRuleBase.EnumSourceDependency.Dependent
        ' The expiration, strike and type sources exist only on option configurations, so the
        ' casts are guarded by IsOption.
        If _OptionConfiguration.IsOption Then
            OptionType.IsEnabled = CType(_OptionConfiguration, Abstracts.OptionConfigurationLegOption).Options_Type_Source <> Abstracts.OptionConfigurationLegRuleBase.EnumSourceDependency.Dependent
            OptionExpiration.IsEnabled = CType(_OptionConfiguration, Abstracts.OptionConfigurationLegOption).Expiration_Source <> Abstracts.OptionConfigurationLegRuleBase.EnumSourceDependency.Dependent
            OptionStrike.IsEnabled = CType(_OptionConfiguration, Abstracts.OptionConfigurationLegOption).Strike_Source <> Abstracts.OptionConfigurationLegRuleBase.EnumSourceDependency.Dependent
        End If
        WatchListView1.UpdateLayout()
        ' The flag is cleared before NotifyForError, so the error icon reflects the freshly
        ' configured, still incomplete order.
        _isLoading = False
        NotifyForError()
    End Sub

    ''' <summary>
    ''' Builds a new order on every read from the current control values, with defaults of Day term,
    ''' NET price type, zero limit and stop prices, no group order type, and BUY when no action is
    ''' selected.
    ''' </summary>
    Public Property Order As Abstracts.Order Implements Interfaces.ICreateOrders.Order
        Get
            Dim _o As New Abstracts.Order
            _o.OrderTerm = Abstracts.OrderBase.EnumOrderTerm.Day
            _o.priceType = Abstracts.OrderBase.EnumPriceType.NET
            If OrderAction.SelectedItem Is Nothing Then
                _o.orderAction = Abstracts.OrderBase.enumOrderAction.BUY
            Else
                ' The action is read from the selected item's Tag, which holds the enumOrderAction
                ' it was created from in LoadOrderActionTypes.
                _o.orderAction = CType(OrderAction.SelectedItem, ComboBoxItem).Tag
            End If

            If _OptionConfiguration.IsOption Then _LineQuote.type = Abstracts.Quote.Enumtype.secopt
            ' Exceptions while filling the order are swallowed, so a partly filled order is still
            ' returned and NotifyForError judges its validity.
            Try
                With _o
                    ' Until expiration, strike and type are all chosen, the strike is reset to 0;
                    ' this changes _LineQuote itself, not only the order being built.
                    If _LineQuote.type = Abstracts.Quote.Enumtype.secopt AndAlso Not IsOptionChainComplete() Then _LineQuote.strikePrice = 0

                    .Quote.Load(_LineQuote.SaveMinimum)


                    ' Text that parses as a number is used as the quantity; anything else, such as
                    ' "abc" or an empty box, gives 0.
                    .orderedQuantity = If(Single.TryParse(Quantity.Text, 0), Quantity.Text, 0)
                    .limitPrice = 0
                    .stopPrice = 0
                    .groupOrderType = Abstracts.OrderBaseSupersub.EnumGroupOrderType.None
                    .orderType = If(_OptionConfiguration.IsOption, Abstracts.OrderBase.EnumOrderType.Option, Abstracts.OrderBase.EnumOrderType.Stock)
                End With
                If _OptionConfiguration.IsOption Then _LineQuote.type = Abstracts.Quote.Enumtype.secopt
            Catch ex As Exception

            End Try
            Return _o

        End Get
        Set(value As Abstracts.Order)
        End Set
    End Property
    ''' <summary>
    ''' Runs once from the constructor. It assigns this line's pool key, gives each direct child of
    ''' LayoutRoot a 1-pixel margin (and a 10-point font if it is a Control), and turns the watch
    ''' list into a fixed, non-interactive display.
    ''' </summary>
    Private Sub InitControlls()
        ItemGUID = Guid.NewGuid.ToString
        'SET THE FONT AND MARGINS
        For Each obj In LayoutRoot.Children
            If TypeOf obj Is FrameworkElement Then
                With CType(obj, FrameworkElement)
                    .Margin = New Thickness(1)
                End With
            End If
            If TypeOf obj Is Control Then
                With CType(obj, Control)
                    .FontSize = 10
                End With
            End If
        Next

        ' The grid is display only: hit testing, row editing, resizing, sorting and scrolling are
        ' all turned off, so it cannot take input or scroll inside the line.
        WatchListView1.ShowGridHeader = Windows.Controls.DataGridHeadersVisibility.None
        WatchListView1.SHowHeaderControls = False


        WatchListView1.SymbolLinkHeader.LinkDropVisibility = Visibility.Hidden
        WatchListView1.IsHitTestVisible = False

        With WatchListView1.DataGrid1
            .BorderThickness = New Thickness(0)
            .AllowDrop = False
            .SelectionMode = Windows.Controls.DataGridSelectionMode.Single
            .IsHitTestVisible = False
            .CanUserAddRows = False
            .CanUserDeleteRows = False
            .CanUserResizeColumns = False
            .CanUserSortColumns = False
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
            .VerticalScrollBarVisibility = ScrollBarVisibility.Disabled
            .HeadersVisibility = Windows.Controls.DataGridHeadersVisibility.None
            .FrozenColumnCount = 0


        End With
        ' Set after the loop, so the title keeps a larger font than the 10 points given to the
        ' other controls.
        LabelTitle.FontSize = 18

    End Sub
    ''' <summary>
    ''' Collapses every direct LayoutRoot child whose Tag is "Option", hiding the option-only inputs
    ''' for stock legs; children with any other tag stay visible.
    ''' </summary>
    Private Sub Setup(ByVal config As Abstracts.OptionConfigurationLegStock)
        For Each obj In LayoutRoot.Children
            If TypeOf obj Is FrameworkElement Then
                With CType(obj, FrameworkElement)
                    If .Tag = "Option" Then .Visibility = Visibility.Collapsed
                End With
            End If
        Next
        ' The title and icon are set only when a header is shown; otherwise the icon is cleared.
        If config.ShowHeader Then
            LabelTitle.Content = "Stock"
            imageIcon.Source = New ImageSourceConverter().ConvertFromString("pack://application:,,,/Resources/Graphics/OptionConfiguration_Stock_Leg_32.png")
        Else
            imageIcon.Source = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Unlike the stock overload, nothing is collapsed here; only the header title and icon change.
    ''' </summary>
    Private Sub Setup(ByVal config As Abstracts.OptionConfigurationLegOption)

        If config.ShowHeader Then
            LabelTitle.Content = "Options"
            imageIcon.Source = New ImageSourceConverter().ConvertFromString("pack://application:,,,/Resources/Graphics/OptionConfiguration_Option_Leg_32.png")
        Else
            imageIcon.Source = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Treated as a global change, which is applied only when the leg is configured to follow the
    ''' global symbol.
    ''' </summary>
    Public Sub NotifyGlobalQuoteChange(q As Abstracts.Quote)
        NotifyGlobalQuoteChange(q, False)
    End Sub
    ''' <summary>
    ''' IsLocal is True when the change comes from this line's own quote entry, which bypasses
    ''' Use_Global_Symbol. A new underlier clears the watch list and restarts the chain: option legs
    ''' request expiration dates and stock legs show the new quote. With the same underlier the
    ''' quote fields are still copied, but no request is made.
    ''' </summary>
    Public Sub NotifyGlobalQuoteChange(q As Abstracts.Quote, IsLocal As Boolean)
        Try
            If _OptionConfiguration.Use_Global_Symbol OrElse IsLocal Then
                ' The underliers are compared before CopyFrom; after the copy they would always
                ' match, and a new symbol could not be detected.
                Dim _sameSymbol As Boolean = _LineQuote.optionUnderlier = q.optionUnderlier
                If Not _sameSymbol Then ClearQuotes()
                _LineQuote.CopyFrom(q)

                Select Case _OptionConfiguration.ConditionGroup
                    Case Abstracts.OptionConfigurationLegBase.EnumOptionConfigurationType.enum_OptionConfiguration_Option_Leg
                        If Not _sameSymbol Then SetupOptionExpirations(q)
                    Case Abstracts.OptionConfigurationLegBase.EnumOptionConfigurationType.enum_OptionConfiguration_Stock_Leg
                        ' DirectCast selects the private Setup(Quote) overload rather than the
                        ' configuration overloads.
                        If Not _sameSymbol Then Setup(DirectCast(q, Abstracts.Quote))
                End Select


                ' While busy (during setup or while applying another line's change) the symbol
                ' change is not reported, which keeps lines from notifying each other in a loop.
                If Not IsBusy Then Manager.NotifyDataChanged(Me, Abstracts.OptionConfigurationLegRuleBase.EnumTarget.Symbol)
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Rebuilds the action combo from the option or the stock action list according to
    ''' ConditionGroup, so it assumes one of those two leg types. The order of items here gives the
    ''' indexes that SetupOrderActionType's Duplicate case copies between lines of the same group.
    ''' </summary>
    Friend Sub LoadOrderActionTypes()
        'set new item sources
        Dim _orderActions As IEnumerable(Of Integer)
        'build a set of items for the order type drop down depending on the condition type - either stock or option
        Select Case _OptionConfiguration.ConditionGroup
            Case Abstracts.OptionConfigurationLegBase.EnumOptionConfigurationType.enum_OptionConfiguration_Option_Leg
                'set ordertype - checking if it is option or stock
                _orderActions = Abstracts.OrderBase.GetOptionOrderActionTypes
            Case Abstracts.OptionConfigurationLegBase.EnumOptionConfigurationType.enum_OptionConfiguration_Stock_Leg
                _orderActions = Abstracts.OrderBase.GetStockOrderActionTypes
        End Select


        ' Clearing can raise SelectionChanged; Setup calls this while _isLoading is True, so no
        ' notification goes out.
        OrderAction.Items.Clear()
        For Each ot As Abstracts.OrderBase.enumOrderAction In _orderActions
            OrderAction.Items.Add(UIHelper.GetListItemByEnum(ot))
        Next
        _orderActions = Nothing

    End Sub


    ''' <summary>
    ''' Adds only the call and put members of EnumchainType, in the order Enum.GetValues returns
    ''' them (ascending by value), and skips none and any other member; SetupPutCallType's Duplicate
    ''' case copies indexes that depend on this order.
    ''' </summary>
    Friend Sub LoadOptionPutCallTypes()
        OptionType.Items.Clear()
        'LOADS ALL THE EXISTING OPTIONS OF THE CLASS - BUT WE NEED ONLY PUT AND CALL - WE SKIP ALL
        For Each _et As Abstracts.OptionChainBase.EnumchainType In [Enum].GetValues(GetType(Abstracts.OptionChainBase.EnumchainType))
            Select Case _et
                Case Abstracts.OptionChainBase.EnumchainType.none
                Case Abstracts.OptionChainBase.EnumchainType.call, Abstracts.OptionChainBase.EnumchainType.put
                    OptionType.Items.Add(UIHelper.GetListItemByEnum(_et))
            End Select
        Next
    End Sub


    ''' <summary>
    ''' Widths match GetDefaultColumns by position: 22 for the first column and 45 for each of the
    ''' other five. Both lists have six entries, so a new column needs a matching width.
    ''' </summary>
    Public Function GetDefaultColumnWidths() As List(Of Integer)
        Dim _widths As New List(Of Integer)
        With _widths
            .Add(22)
            .Add(45)
            .Add(45)
            .Add(45)
            .Add(45)
            .Add(45)
        End With
        Return _widths
    End Function
    ''' <summary>
    ''' The sixth column depends on the leg type, openInterest for options and totalVolume for
    ''' stocks, so _OptionConfiguration must be set before this is called.
    ''' </summary>
    Public Function GetDefaultColumns() As List(Of String)
        'create a list of columns for the quotegrid control
        Dim _list As New List(Of String)
        With _list
            .Add("dirLast")
            .Add("bid")
            .Add("lastTrade")
            .Add("Change")
            .Add("ask")
            If _OptionConfiguration.IsOption Then
                .Add("openInterest")
            Else
                .Add("totalVolume")
            End If
        End With

        Return _list
    End Function

    ''' <summary>
    ''' Fills both fixed-content combos; the put/call list is loaded for stock legs as well as
    ''' option legs.
    ''' </summary>
    Private Sub LoadOptionOrderLine()

        LoadOrderActionTypes()

        LoadOptionPutCallTypes()

    End Sub
    ''' <summary>
    ''' this method initailizes the order object
    ''' </summary>
    ''' <param name="sourceQuote"></param>
    ''' <remarks></remarks>
    Private Sub Setup(ByVal sourceQuote As Abstracts.Quote)


        'CLEAR ALL
        WatchListView1.ClearAllQuotes()

        'set the location of xample : MSFT 11-10-2015
        If _OptionConfiguration.IsOption Then sourceQuote.type = Abstracts.Quote.Enumtype.secopt

        ' The new Quote is rebuilt from the minimal serialized form, so the watch list gets its
        ' own object marked PendingApproval. For option legs the source's type was set to secopt
        ' first, which also changes the caller's quote, often _LineQuote.
        Dim q As New Abstracts.Quote(sourceQuote.SaveMinimum)
        'IMPORTANT : DO NOT USE COPY
        'COPY CREATES A REFERENCE AND ALL UPDATES TO DIRTY FIELDS ARE BOUND TO THE ORIGINAL
        q.PendingApproval = True
        ' Option legs show a row only once the quote is an option. Stock legs always show one, and
        ' an option quote on underlier X is replaced by a plain quote for X.
        If _OptionConfiguration.IsOption Then
            If q.IsOption Then
                WatchListView1.AddQuote(q)
            End If
        Else
            If q.IsOption Then q = New Abstracts.Quote(q.optionUnderlier)
            q.PendingApproval = True
            WatchListView1.AddQuote(q)
        End If
    End Sub

    'this methode is the most complex one of the whole ui
    'it takes care of checking the rules and set the values based on local 
    'and global configs

    Private Sub Setup(ByVal e As OptionOrderLine, ByVal _target As Abstracts.OptionConfigurationLegRuleBase.EnumTarget) Handles Manager.OnDataChanged
        ' Ignored while this line is being configured, so changes elsewhere cannot push values
        ' into a half-built line.
        If _isLoading Then Return
        If e Is Me Then
            NotifyForError()
            RaiseRedraw()
            Exit Sub
        End If

        Dim _oLine As OptionOrderLine = e

        'CHECK IF THEY ARE OF SAME GROUP
        If _oLine._OptionConfiguration.ConditionGroup <> _OptionConfiguration.ConditionGroup Then Exit Sub
        ' Only a different line of the same group gets this far. IsBusy is set so that the combo
        ' changes below are not reported again; because the flag lives on Manager, it also mutes
        ' any line that shares the same Manager until it is reset after the Try block.
        Manager.IsBusy = True
        Dim _edep As Abstracts.OptionConfigurationLegOption = Nothing
        Try

            Select Case _target
                Case Abstracts.OptionConfigurationLegRuleBase.EnumTarget.Strike
                    If _OptionConfiguration.IsOption Then

                        _edep = DirectCast(_OptionConfiguration, Abstracts.OptionConfigurationLegOption)
                        Select Case _edep.Strike_Source
                            Case Abstracts.OptionConfigurationLegRuleBase.EnumSourceDependency.Global

                            Case Abstracts.OptionConfigurationLegRuleBase.EnumSourceDependency.Dependent
                                ' Example: with Strike_Dependency_Index 1, only a change from the
                                ' line whose OrderIndex is 1 is copied, and changes from other
                                ' lines are ignored.
                                If _oLine._OptionConfiguration.OrderIndex = _edep.Strike_Dependency_Index Then
                                    SetupStrike(_edep.Strike_Behavior, _oLine)
                                End If
                        End Select
                    End If
                    ' UpdateOption runs even when nothing was copied (for example, with a Global
                    ' source), so _LineQuote keeps up with the combos.
                    UpdateOption()


                Case Abstracts.OptionConfigurationLegRuleBase.EnumTarget.Expiration
                    If _OptionConfiguration.IsOption Then

                        _edep = DirectCast(_OptionConfiguration, Abstracts.OptionConfigurationLegOption)

                        Select Case _edep.Expiration_Source
                            Case Abstracts.OptionConfigurationLegRuleBase.EnumSourceDependency.Global
                            Case Abstracts.OptionConfigurationLegRuleBase.EnumSourceDependency.Dependent
                                If _oLine._OptionConfiguration.OrderIndex = _edep.Expiration_Dependency_Index Then
                                    SetupExpiration(_edep.Expiration_Behavior, _oLine)
                                End If
                        End Select

                    End If
                    UpdateOption()


                Case Abstracts.OptionConfigurationLegRuleBase.EnumTarget.None

                Case Abstracts.OptionConfigurationLegRuleBase.EnumTarget.Options_Type
                    If DirectCast(_OptionConfiguration, Abstracts.OptionConfigurationLegOption).IsOption Then
                        _edep = DirectCast(_OptionConfiguration, Abstracts.OptionConfigurationLegOption)
                        Select Case _edep.Options_Type_Source
                            Case Abstracts.OptionConfigurationLegRuleBase.EnumSourceDependency.Global

                            Case Abstracts.OptionConfigurationLegRuleBase.EnumSourceDependency.Dependent
                                If _oLine._OptionConfiguration.OrderIndex = _edep.Options_Type_Dependency_Index Then SetupPutCallType(_edep.Options_Type_Behavior, _oLine)
                        End Select
                    End If
                    UpdateOption()


                ' The order action follows another line only through a Dependent source; a Global
                ' source leaves it unchanged.
                Case Abstracts.OptionConfigurationLegRuleBase.EnumTarget.Order_Type
                    Select Case _OptionConfiguration.Order_Type_Source
                        Case Abstracts.OptionConfigurationLegRuleBase.EnumSourceDependency.Global
                        Case Abstracts.OptionConfigurationLegRuleBase.EnumSourceDependency.Dependent
                            If _oLine._OptionConfiguration.OrderIndex = _OptionConfiguration.Order_Type_Dependency_Index Then
                                SetupOrderActionType(_OptionConfiguration.Order_Type_Behavior, _oLine)
                            End If
                    End Select

                Case Abstracts.OptionConfigurationLegRuleBase.EnumTarget.Quantity
                    Select Case _OptionConfiguration.Quantity_Source
                        Case Abstracts.OptionConfigurationLegRuleBase.EnumSourceDependency.Global
                            ' A Global quantity copies the sender's value unchanged, so this line
                            ' follows whichever line last reported a quantity.
                            Quantity.Text = _oLine.QuantityValue
                        Case Abstracts.OptionConfigurationLegRuleBase.EnumSourceDependency.Dependent
                            If _oLine._OptionConfiguration.OrderIndex = _OptionConfiguration.Quantity_Dependency_Index Then
                                ' The sender's quantity is scaled by Quantity_Factor and converted
                                ' with CInt, which rounds halves to even: a factor of 0.5 on 5
                                ' gives 2.5, which becomes 2, and a factor of 2 on 3 gives 6.
                                Quantity.Text = CInt(([Decimal].Multiply(_OptionConfiguration.Quantity_Factor, _oLine.QuantityValue)))
                            End If
                    End Select

                Case Abstracts.OptionConfigurationLegRuleBase.EnumTarget.Symbol
            End Select
        Catch
        End Try
        _edep = Nothing

        ' Reset after the Try block, so an exception in any branch cannot leave the Manager busy;
        ' RaiseRedraw then tells listeners the order may have changed.
        Manager.IsBusy = False
        RaiseRedraw()

    End Sub
    ''' <summary>
    ''' Integer form of the quantity text that other lines read; non-numeric text gives 0, and CInt
    ''' rounds halves to even, so "2.5" gives 2 and "3.5" gives 4.
    ''' </summary>
    Public ReadOnly Property QuantityValue As Integer
        Get
            If IsNumeric(Quantity.Text) Then Return CInt(Quantity.Text)
            Return 0
        End Get
    End Property
    ''' <summary>
    ''' Only numeric text is reported, so clearing the box while typing does not push a zero to
    ''' dependent lines.
    ''' </summary>
    Private Sub Quantity_TextChanged(sender As Object, e As TextChangedEventArgs) Handles Quantity.TextChanged

        If Not IsBusy And IsNumeric(Quantity.Text) Then
            Manager.NotifyDataChanged(Me, Abstracts.OptionConfigurationLegRuleBase.EnumTarget.Quantity)
        End If


    End Sub
    ''' <summary>
    ''' True while this line is being set up or while the Manager is applying a change; the change
    ''' handlers check it so values set by code are not reported again.
    ''' </summary>
    Private Function IsBusy() As Boolean
        Return Manager.IsBusy OrElse _isLoading
    End Function
    ''' <summary>
    ''' For Duplicate, rebuilds the expiration list from the source line only if it is empty or the
    ''' option type or underlier differs. Each item is a new ComboBoxItem with a copied tag, because
    ''' one WPF element cannot belong to two combos. The source's selected index is then applied and
    ''' strike data requested. Other behaviors change nothing here.
    ''' </summary>
    Private Sub SetupExpiration(ByVal behavior As Abstracts.OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior, ByVal sourceLine As OptionOrderLine)
        Try
            Dim _isDifferent As Boolean
            Select Case behavior
                Case Abstracts.OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior.Duplicate
                    If OptionExpiration.Items.Count = 0 OrElse _LineQuote.OptionType <> sourceLine._LineQuote.OptionType OrElse _LineQuote.optionUnderlier <> sourceLine._LineQuote.optionUnderlier Then
                        _isDifferent = True
                    End If
                    If _isDifferent Then
                        OptionExpiration.Items.Clear()
                        If sourceLine.ExpirationCombo.Items.Count > 0 Then
                            Dim _item As New ComboBoxItem

                            For Each e As ComboBoxItem In sourceLine.ExpirationCombo.Items
                                _item = New ComboBoxItem
                                _item.Content = e.Content
                                _item.Tag = CType(e.Tag, Abstracts.OptionChainExpirationDate).Copy()

                                OptionExpiration.Items.Add(_item)
                            Next
                        End If
                    End If

                    ' Setting SelectedIndex raises SelectionChanged, but IsBusy is True at this
                    ' point, so the strike request has to be made directly here.
                    OptionExpiration.SelectedIndex = sourceLine.ExpirationCombo.SelectedIndex
                    RequestoptionData()
            End Select
            ' If the list is empty there is nothing left to do; if the source has nothing selected
            ' (-1), this line's selection is cleared to match.
            If OptionExpiration.Items.Count = 0 Then Exit Sub
            If sourceLine.ExpirationCombo.SelectedIndex = -1 Then
                OptionExpiration.SelectedIndex = sourceLine.ExpirationCombo.SelectedIndex

                Exit Sub
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Follows the same pattern as SetupExpiration, but the list is also rebuilt when the
    ''' expirations differ, because the strikes depend on the expiration. OptionChain tags are
    ''' copied, and any other tag is reused as the same object.
    ''' </summary>
    Private Sub SetupStrike(ByVal behavior As Abstracts.OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior, ByVal sourceLine As OptionOrderLine)
        Try
            Dim _isDifferent As Boolean
            Select Case behavior
                Case Abstracts.OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior.Duplicate
                    If OptionStrike.Items.Count = 0 OrElse _LineQuote.OptionType <> sourceLine._LineQuote.OptionType OrElse _LineQuote.optionUnderlier <> sourceLine._LineQuote.optionUnderlier OrElse _LineQuote.GetExpiration <> sourceLine._LineQuote.GetExpiration Then
                        _isDifferent = True
                    End If
                    If _isDifferent Then
                        OptionStrike.Items.Clear()
                        If sourceLine.StrikeCombo.Items.Count > 0 Then
                            Dim _item As New ComboBoxItem
                            For Each e As ComboBoxItem In sourceLine.StrikeCombo.Items
                                _item = New ComboBoxItem
                                _item.Content = e.Content
                                _item.Tag = If(TypeOf e.Tag Is Abstracts.OptionChain, CType(e.Tag, Abstracts.OptionChain).Copy(), e.Tag)

                                OptionStrike.Items.Add(_item)
                            Next
                        End If
                    End If

                    OptionStrike.SelectedIndex = sourceLine.StrikeCombo.SelectedIndex
            End Select
            If OptionStrike.Items.Count = 0 Then Exit Sub
            If sourceLine.StrikeCombo.SelectedIndex = -1 Then
                OptionStrike.SelectedIndex = sourceLine.StrikeCombo.SelectedIndex
                Exit Sub
            End If
            Select Case behavior
                Case Abstracts.OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior.Equidistant
            End Select
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' A cleared selection on the source clears this one. Duplicate copies the index. The three
    ''' Same_Type_* behaviors map call to put and put to call and select the result through
    ''' UIHelper.SetComboIndex; any other source type leaves the combo unchanged. Other behaviors do
    ''' nothing.
    ''' </summary>
    Private Sub SetupPutCallType(ByVal behavior As Abstracts.OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior, ByVal sourceLine As OptionOrderLine)
        If sourceLine.OptionsTypeCombo.SelectedIndex = -1 Then
            OptionType.SelectedIndex = sourceLine.OptionsTypeCombo.SelectedIndex
            Exit Sub
        End If
        Select Case behavior
            Case Abstracts.OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior.Duplicate
                OptionType.SelectedIndex = sourceLine.OptionsTypeCombo.SelectedIndex
            Case Abstracts.OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior.Same_Type_Inverse_Position, Abstracts.OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior.Same_Type_Same_Position, Abstracts.OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior.Same_Type_Important_Lot_Same_Position
                ' The source item's Tag holds its EnumchainType, and the integer value of the
                ' mapped type is what SetComboIndex receives.
                Dim _enumPosition As Abstracts.OptionChainBase.EnumchainType = sourceLine.OptionsTypeCombo.SelectedItem.Tag
                Dim _itemFound As Boolean = True
                Select Case _enumPosition
                    Case Abstracts.OptionChainBase.EnumchainType.call
                        _enumPosition = Abstracts.OptionChainBase.EnumchainType.put
                    Case Abstracts.OptionChainBase.EnumchainType.put
                        _enumPosition = Abstracts.OptionChainBase.EnumchainType.call
                    Case Else
                        _itemFound = False
                End Select
                If _itemFound Then
                    UIHelper.SetComboIndex(OptionType, CInt(_enumPosition))
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Sets this line's action from the source line's action. A cleared source clears this one,
    ''' Duplicate copies the index, and the three mapping behaviors translate the action through a
    ''' fixed table. Actions not in the table are kept as they are, and any other behavior makes no
    ''' change.
    ''' </summary>
    Private Sub SetupOrderActionType(ByVal behavior As Abstracts.OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior, ByVal sourceLine As OptionOrderLine)
        If sourceLine.OrderActionCombo.SelectedIndex = -1 Then
            OrderAction.SelectedIndex = sourceLine.OrderActionCombo.SelectedIndex
            Exit Sub
        End If

        Select Case behavior
            Case Abstracts.OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior.Duplicate
                OrderAction.SelectedIndex = sourceLine.OrderActionCombo.SelectedIndex
                Exit Sub
        End Select

        Dim _etargetOrderAction As Abstracts.OrderBase.enumOrderAction
        _etargetOrderAction = sourceLine.OrderActionCombo.SelectedItem.Tag
        Dim _found As Boolean = True
        ' The table is chosen by the source's leg type; OnDataChanged pairs only lines of the same
        ' group, so it matches this line's own action list.
        If sourceLine._OptionConfiguration.IsOption Then
            Select Case behavior
                ' Each option table swaps its four actions in pairs, so applying it twice gives
                ' back the original; for example, Inverse_Action_Inverse_Type maps BUY to SBUY and
                ' SBUY back to BUY.
                Case Abstracts.OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior.Inverse_Action_Inverse_Type
                    Select Case _etargetOrderAction
                        Case Abstracts.OrderBase.enumOrderAction.CSEL
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.SSEL
                        Case Abstracts.OrderBase.enumOrderAction.SBUY
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.BUY
                        Case Abstracts.OrderBase.enumOrderAction.BUY
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.SBUY
                        Case Abstracts.OrderBase.enumOrderAction.SSEL
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.CSEL
                    End Select
                Case Abstracts.OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior.Inverse_Action_Same_Type
                    Select Case _etargetOrderAction
                        Case Abstracts.OrderBase.enumOrderAction.CSEL
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.BUY
                        Case Abstracts.OrderBase.enumOrderAction.SBUY
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.SSEL
                        Case Abstracts.OrderBase.enumOrderAction.BUY
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.CSEL
                        Case Abstracts.OrderBase.enumOrderAction.SSEL
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.SBUY
                    End Select
                Case Abstracts.OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior.Same_Action_Inverse_Type
                    Select Case _etargetOrderAction
                        Case Abstracts.OrderBase.enumOrderAction.CSEL
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.SBUY
                        Case Abstracts.OrderBase.enumOrderAction.SBUY
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.CSEL
                        Case Abstracts.OrderBase.enumOrderAction.BUY
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.SSEL
                        Case Abstracts.OrderBase.enumOrderAction.SSEL
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.BUY
                    End Select
                Case Else
                    _found = False
            End Select

            If _found Then UIHelper.SetComboIndex(OrderAction, CInt(_etargetOrderAction))
        Else
            ' The stock tables also swap in pairs; for example, Inverse_Action_Same_Type maps SELL
            ' to SSHR and BUY to COV, and back again.
            Select Case behavior
                Case Abstracts.OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior.Inverse_Action_Inverse_Type
                    Select Case _etargetOrderAction
                        Case Abstracts.OrderBase.enumOrderAction.SELL
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.COV
                        Case Abstracts.OrderBase.enumOrderAction.SSHR
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.BUY
                        Case Abstracts.OrderBase.enumOrderAction.BUY
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.SSHR
                        Case Abstracts.OrderBase.enumOrderAction.COV
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.SELL
                    End Select
                Case Abstracts.OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior.Inverse_Action_Same_Type
                    Select Case _etargetOrderAction
                        Case Abstracts.OrderBase.enumOrderAction.SELL
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.SSHR
                        Case Abstracts.OrderBase.enumOrderAction.SSHR
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.SELL
                        Case Abstracts.OrderBase.enumOrderAction.BUY
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.COV
                        Case Abstracts.OrderBase.enumOrderAction.COV
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.BUY
                    End Select
                Case Abstracts.OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior.Same_Action_Inverse_Type
                    Select Case _etargetOrderAction
                        Case Abstracts.OrderBase.enumOrderAction.SELL
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.BUY
                        Case Abstracts.OrderBase.enumOrderAction.SSHR
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.COV
                        Case Abstracts.OrderBase.enumOrderAction.BUY
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.SELL
                        Case Abstracts.OrderBase.enumOrderAction.COV
                            _etargetOrderAction = Abstracts.OrderBase.enumOrderAction.SSHR
                    End Select
                Case Else
                    _found = False
            End Select
            If _found Then UIHelper.SetComboIndex(OrderAction, CInt(_etargetOrderAction))

        End If


    End Sub
    ''' <summary>
    ''' Order-action changes made by the user are reported; changes made while busy (during setup or
    ''' while copying from another line) are not.
    ''' </summary>
    Private Sub OrderAction_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles OrderAction.SelectionChanged


        If Not IsBusy Then Manager.NotifyDataChanged(Me, Abstracts.OptionConfigurationLegRuleBase.EnumTarget.Order_Type)

    End Sub
    ''' <summary>
    ''' _LineQuote is updated before notifying, so another line comparing _LineQuote.OptionType in
    ''' SetupExpiration or SetupStrike sees the new type.
    ''' </summary>
    Private Sub OptionType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles OptionType.SelectionChanged

        If Not IsBusy Then
            UpdateOption()
            Manager.NotifyDataChanged(Me, Abstracts.OptionConfigurationLegRuleBase.EnumTarget.Options_Type)
        End If
    End Sub

    ''' <summary>
    ''' The strike request for the new expiration starts first. Its strikes arrive later through
    ''' OptionChainDataSource1, whose handler reports Strike separately.
    ''' </summary>
    Private Sub OptionExpiration_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles OptionExpiration.SelectionChanged
        If Not IsBusy Then
            RequestoptionData()
            UpdateOption()
            Manager.NotifyDataChanged(Me, Abstracts.OptionConfigurationLegRuleBase.EnumTarget.Expiration)
        End If

    End Sub
    ''' <summary>
    ''' Delivers option-chain results; its end-of-update handler uses Dispatcher.Invoke to move the
    ''' work onto the UI thread before it touches the combos.
    ''' </summary>
    Private WithEvents OptionChainDataSource1 As New Abstracts.OptionChainDataSource
    Private Sub OptionChainDataSource1_OnCollectionChangedEndUpdate(sender As Object, e As NotifyCollectionChangedEventArgs) Handles OptionChainDataSource1.OnCollectionChangedEndUpdate
        Dispatcher.Invoke(Sub()
                              OptionChainDataSource1_OnCollectionChangedEndUpdateThread(sender, e)
                          End Sub)
    End Sub
    ''' <summary>
    ''' Calls UnBind, drops this line's pending chain request, pulls the matching chains from the
    ''' pool, and rebuilds the strike combo with each strike rounded to two decimals (for example,
    ''' 42.125 shows as 42.12 with round-half-to-even). "Select" is inserted at index 0 and
    ''' selected, so real strikes start at index 1, as the "&lt; 1" tests in UpdateOption and
    ''' IsOptionChainComplete expect.
    ''' </summary>
    Private Sub OptionChainDataSource1_OnCollectionChangedEndUpdateThread(sender As Object, e As NotifyCollectionChangedEventArgs)

        OptionChainDataSource1.UnBind()
        With MasterHolder.GetMaster.DataManager
            .PoolOfOptionChainRequest.RemoveItemsByDataOwnerKey(ItemGUID)
        End With

        OptionChainDataSource1.UpdateData(MasterHolder.GetMaster.DataManager.PoolOfOptionChain)
        OptionStrike.Items.Clear()


        Dim _item As New ComboBoxItem
        For Each oc In OptionChainDataSource1.DataSource.Source
            _item = New ComboBoxItem
            _item.Content = Math.Round(CType(oc, Abstracts.OptionChain).strikePrice, 2)
            _item.Tag = oc
            OptionStrike.Items.Add(_item)
        Next
        'Kill Fluff items in ComboBox
        If OptionStrike.Items.Count > 0 Then
            _item = New ComboBoxItem
            _item.Content = "Select"
            _item.Tag = New Abstracts.OptionChainPair(New Abstracts.OptionChain, New Abstracts.OptionChain)
            OptionStrike.Items.Insert(0, _item)
            ' With the placeholder selected, UpdateOption keeps the strike at 0 until the user
            ' picks a real strike.
            OptionStrike.SelectedIndex = 0
        Else
            'This should not happen Every SYMBOL SHOULD HAVE OPTON STRIKES
        End If

        ' Reported without checking IsBusy, so Dependent strike lines can rebuild from the fresh
        ' list.
        Manager.NotifyDataChanged(Me, Abstracts.OptionConfigurationLegRuleBase.EnumTarget.Strike)

    End Sub
    ''' <summary>
    ''' Removes this line's chain requests and results from the pools, so the next request starts
    ''' from an empty set.
    ''' </summary>
    Public Sub RemoveDataKeys()
        With MasterHolder.GetMaster.DataManager
            .PoolOfOptionChainRequest.RemoveItemsByDataOwnerKey(ItemGUID)
            .PoolOfOptionChain.RemoveItemsByDataOwnerKey(ItemGUID)
        End With
    End Sub
    ''' <summary>
    ''' Index 0 is the "Select" placeholder, so nothing is requested for it or for an empty list.
    ''' The request always asks for call strikes only, so the strike list does not depend on the
    ''' put/call choice; it is temporary data owned by ItemGUID.
    ''' </summary>
    Private Sub RequestoptionData()
        If OptionExpiration.Items.Count = 0 Then Exit Sub
        'Kill Fluff items in ComboBox
        If OptionExpiration.SelectedIndex < 1 Then Exit Sub

        'ONLY RESET IF WE GET A NEW REQUEST FOR DATA TO AVOID RESET ISSUES
        RemoveDataKeys()

        Dim _ocr As New Abstracts.OptionChainRequest
        With _ocr
            .IsTempData = True
            .DataOwnerKey = ItemGUID
            .SetExpiration(CType(Me.OptionExpiration.SelectedItem.tag, Abstracts.OptionChainExpirationDate).GetExpiration)
            .symbol = _LineQuote.optionUnderlier
            .OptionType = Abstracts.OptionChainBase.EnumchainType.call
            .RequiresStrikesOnly = True
        End With

        OptionChainDataSource1.FilterByTypeAndExpiration(MasterHolder.GetMaster.DataManager, _ocr)

    End Sub
    ''' <summary>
    ''' A new strike is written into _LineQuote before dependent lines are notified.
    ''' </summary>
    Private Sub OptionStrike_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles OptionStrike.SelectionChanged
        If Not IsBusy Then
            UpdateOption()
            Manager.NotifyDataChanged(Me, Abstracts.OptionConfigurationLegRuleBase.EnumTarget.Strike)
        End If


    End Sub
    ''' <summary>
    ''' Listener exceptions are swallowed, so a failing subscriber does not stop the error-icon
    ''' update that follows.
    ''' </summary>
    Private Sub RaiseRedraw()
        Try
            RaiseEvent OnOrderChanged(Me)
        Catch
        End Try
        NotifyForError()
    End Sub
    ''' <summary>
    ''' Reading Order rebuilds the order and may reset _LineQuote's strike to 0. An invalid order
    ''' shows the error icon with the first error's Problem as the tooltip, or an empty tooltip if
    ''' no errors were recorded; a valid order hides the icon.
    ''' </summary>
    Private Sub NotifyForError()

        Dim _o As Abstracts.Order = Order
        Try
            If _o.IsValid Then
                imageError.Visibility = Visibility.Collapsed
            Else
                imageError.Visibility = Visibility.Visible
                imageError.ToolTip = New ToolTip
                CType(imageError.ToolTip, ToolTip).Content = If(_o.Errors.HasErrors(), _o.Errors(0).Problem, "")
            End If

        Catch
        End Try
        _o = Nothing

    End Sub
#End Region


#Region "OPTION CHAIN"
    ''' <summary>
    ''' This methode requests the EXPIRATION DATES OF OPTIONS
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetupOptionExpirations(ByVal sourceQuote As Abstracts.Quote)
        ' An empty underlier makes no request. Otherwise both lists are cleared and a temporary
        ' expiration request for the upper-cased, trimmed symbol is added under ItemGUID.
        If sourceQuote.optionUnderlier = vbNullString Then Exit Sub

        OptionExpiration.Items.Clear()
        OptionStrike.Items.Clear()
        Dim _oce As New Abstracts.OptionChainExpirationDateRequest

        With _oce
            .symbol = sourceQuote.optionUnderlier.ToUpper.Trim
            .IsTempData = True
            .DataOwnerKey = ItemGUID

        End With

        ' The handler is attached before the request is added, so the reply cannot arrive before
        ' anyone is listening; it detaches itself on the first update it handles.
        AddHandler MasterHolder.GetMaster.DataManager.PoolOfOptionExpiredates.Items.CollectionChangedEndUpdate, AddressOf FillOptionsExpirations

        MasterHolder.GetMaster.DataManager.Pools(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.OptionExpiredatesRequest).AddIfNotExist(_oce, ItemGUID)
    End Sub
    ''' <summary>
    ''' View over the shared expiration pool; its source and filter are attached once, on the first
    ''' reply.
    ''' </summary>
    Private WithEvents OptionsExpirations As New CollectionViewSource
    ''' <summary>
    ''' Holds one OptionChainSuperBase with the current underlier; the view's filter is
    ''' _baseFilter.FilterByUnderLier, so changing its contents changes which expirations pass.
    ''' </summary>
    Private _baseFilter As New Abstracts.BaseFilter
    ''' <summary>
    ''' Uses Dispatcher.Invoke so the combo is filled on the UI thread.
    ''' </summary>
    Private Sub FillOptionsExpirations(sender As Object, e As NotifyCollectionChangedEventArgs)
        Dispatcher.Invoke(Sub()
                              FillOptionsExpirationsOnThread(sender, e)
                          End Sub)
    End Sub
    ''' <summary>
    ''' Detaches first, so one request leads to one fill. It exits if the underlier is empty or
    ''' _baseFilter has been released by Dispose. The filter is reset to the current underlier, so a
    ''' pool holding dates for several symbols yields only this symbol's dates; an Expiration report
    ''' then lets Dependent lines copy the list.
    ''' </summary>
    Private Sub FillOptionsExpirationsOnThread(sender As Object, e As NotifyCollectionChangedEventArgs)
        RemoveHandler MasterHolder.GetMaster.DataManager.PoolOfOptionExpiredates.Items.CollectionChangedEndUpdate, AddressOf FillOptionsExpirations
        If _LineQuote.optionUnderlier = vbNullString Then Exit Sub
        If _baseFilter Is Nothing Then Exit Sub
        OptionExpiration.Items.Clear()
        Dim _ocb As New Abstracts.OptionChainSuperBase
        _ocb.symbol = _LineQuote.optionUnderlier.Trim
        _baseFilter.Clear()
        _baseFilter.Add(_ocb)

        If OptionsExpirations.Source Is Nothing Then
            OptionsExpirations.Source = MasterHolder.GetMaster.DataManager.PoolOfOptionExpiredates.Items
            OptionsExpirations.View.Filter = AddressOf _baseFilter.FilterByUnderLier
        End If
        Dim _item As New ComboBoxItem
        ' Refresh is required because the filter's contents changed without the view being told.
        OptionsExpirations.View.Refresh()
        For Each oc In OptionsExpirations.View
            _item = New ComboBoxItem
            _item.Content = CType(oc, Abstracts.OptionChainExpirationDate).GetDateDisplay
            _item.Tag = oc
            OptionExpiration.Items.Add(_item)
        Next

        'Kill Fluff items that was added to ComboBox
        If OptionExpiration.Items.Count > 0 Then
            _item = New ComboBoxItem
            _item.Content = "Select"
            _item.Tag = New Abstracts.OptionChainExpirationDate
            OptionExpiration.Items.Insert(0, _item)
            ' Index 0 means no expiration is chosen; RequestoptionData and UpdateOption both treat
            ' it that way.
            OptionExpiration.SelectedIndex = 0
        Else
            'This should not happen Every SYMBOL SHOULD HAVE OPTON EXPIRATIONS
        End If

        Manager.NotifyDataChanged(Me, Abstracts.OptionConfigurationLegRuleBase.EnumTarget.Expiration)

    End Sub
    ''' <summary>
    ''' A symbol typed into this line's own entry is applied even when the leg does not follow the
    ''' global symbol.
    ''' </summary>
    Private Sub QuoteEntry1_OnSymbolChange(sender As Abstracts.Quote) Handles QuoteEntry1.OnSymbolChange
        NotifyGlobalQuoteChange(sender, True)
    End Sub

    ''' <summary>
    ''' Does nothing until all three combos have items. Index 0 of expiration and strike is the
    ''' placeholder, giving no expiration and strike 0, and a type index below 0 gives none. The
    ''' quote is marked secopt and passed to Setup(Quote), which redraws the watch-list row.
    ''' </summary>
    Private Sub UpdateOption()
        If OptionExpiration.Items.Count = 0 Then Exit Sub
        If OptionStrike.Items.Count = 0 Then Exit Sub
        If OptionType.Items.Count = 0 Then Exit Sub
        With _LineQuote
            If OptionExpiration.SelectedIndex < 1 Then
                .SetExpiration(Nothing)
            Else
                .SetExpiration(CType(Me.OptionExpiration.SelectedItem.tag, Abstracts.OptionChainExpirationDate).GetExpiration)
            End If

            If OptionStrike.SelectedIndex < 1 Then
                .strikePrice = 0
            Else
                .strikePrice = CType(Me.OptionStrike.SelectedItem.tag, Abstracts.OptionChain).strikePrice

            End If
            If OptionType.SelectedIndex < 0 Then
                .OptionType = Abstracts.OptionChainBase.EnumchainType.none
            Else
                .OptionType = CType(Me.OptionType.SelectedItem.tag, Abstracts.OptionChainBase.EnumchainType)
            End If

            .type = Abstracts.Quote.Enumtype.secopt
        End With
        Setup(_LineQuote)
        NotifyForError()
    End Sub
    ''' <summary>
    ''' The type combo has no placeholder, so index 0 is a real choice there, while expiration and
    ''' strike need index 1 or higher.
    ''' </summary>
    Private Function IsOptionChainComplete() As Boolean
        Return OptionExpiration.SelectedIndex > 0 And OptionStrike.SelectedIndex > 0 And OptionType.SelectedIndex > -1
    End Function
    Private Sub ClearQuotes()
        WatchListView1.ClearAllQuotes()
    End Sub
#End Region

End Class
