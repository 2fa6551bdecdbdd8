' Shows one market quote inside a user control, in one of several layouts: small, medium, minimum,
' a large order panel, or a one-row data grid. Bind copies the quote, requests its data from the
' shared DataManager under this view's ItemGUID, and points a filtered CollectionViewSource over
' the shared quote pool at it. That filtered view is both the DataContext and the grid's
' ItemsSource. Setting DisplayMode re-runs UpdateVisibility and then UpdateView. Dispose and
' rebinding undo the subscriptions under the same GUID. LoadLayout and SaveLayout store the mode
' and grid columns in XML.
Imports System.ComponentModel
Imports garleDor.GridManager
Imports garleDor.Abstracts
Imports garleDor.Data.DataContainers
Imports garleDor.Interfaces
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Data

Public NotInheritable Class QuoteView
    Inherits System.Windows.Controls.UserControl
    Implements IDisposable
    Implements IColumnConfigure
    Implements ILayout
    Implements ISubscribe

#Region " Events and Delegates "

    Public Event OnGridSelectionChangedByMouse(ByVal SelectedQuote As Quote)

#End Region

    ''' <summary>
    ''' The DataContext stays Nothing until Bind supplies the filtered view. The GUID made here is
    ''' the key for every subscribe and unsubscribe call this view makes, so it must not change
    ''' afterwards. UpdateVisibility runs with no bound quote, so it only sets the panels.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        DataContext = Nothing
        ' Subscriptions are keyed by this GUID, so it has to exist before the first Bind.
        ItemGUID = Guid.NewGuid.ToString
        WeakReference_Collection_View = New WeakReference(_view)
        Canvas.SetLeft(PanelBigView, 0)
        Canvas.SetTop(PanelBigView, 0)
        UpdateVisibility()
    End Sub

    Public Property ItemGUID As String Implements ISubscribe.ItemGuid

    Friend Property HideBidAsk As Boolean
    Friend Property HidePrice As Boolean
    Friend Property HideChange As Boolean
    Friend Property HideImage As Boolean
    Friend Property HideCompany As Boolean
    Friend Property HideSymbol As Boolean
    Friend Property ShowBidAskInfoOnPriceLine As Boolean
    Friend Property DynamicallyAdjustSize As Boolean = True
    Friend Property DynamicallyAdjustWidthSize As Boolean = True
    Friend Property DynamicallyAdjustHeightSize As Boolean = True
    Friend Enum EnumDisplayMode
        NoneSet = 0 : Small_Horizontal : Medium_View : Big_OrderView : Grid : Minimum_View
    End Enum
    Private _eDisplayMode As EnumDisplayMode = EnumDisplayMode.Small_Horizontal
    Friend Property DisplayMode As EnumDisplayMode
        Get
            Return _eDisplayMode
        End Get
        Set(value As EnumDisplayMode)
            _eDisplayMode = value
            UpdateVisibility()
        End Set
    End Property

    ''' <summary>
    ''' Each panel's visibility is derived from whether it matches the current mode. UpdateView then
    ''' refreshes the newly chosen panel, and it does nothing while no quote is bound.
    ''' </summary>
    Friend Sub UpdateVisibility()
        PanelSmallView.Visibility = UIHelper.ToVisibilityCollasped(_eDisplayMode = EnumDisplayMode.Small_Horizontal)
        PanelMediumView.Visibility = UIHelper.ToVisibilityCollasped(_eDisplayMode = EnumDisplayMode.Medium_View)
        PanelBigView.Visibility = UIHelper.ToVisibilityCollasped(_eDisplayMode = EnumDisplayMode.Big_OrderView)
        PanelDataGrid.Visibility = UIHelper.ToVisibilityCollasped(_eDisplayMode = EnumDisplayMode.Grid)
        PanelMinimumView.Visibility = UIHelper.ToVisibilityCollasped(_eDisplayMode = EnumDisplayMode.Minimum_View)
        UpdateView(BindedQuote)
    End Sub
    ''' <summary>
    ''' Holds copies of the quotes this view lets through. Its IsFiltered method becomes the
    ''' predicate on the pooled collection view.
    ''' </summary>
    Private _filter As New BaseFilter
    Private _view As New CollectionViewSource

    Private WeakReference_Collection_View As WeakReference
    Friend BindOnce As Boolean

    Friend Property BindedQuote As Quote

    Public IgnoreStockDataAssociatedWithOption As Boolean

    Friend Function IsDisplayingGrid() As Boolean
        Return DataGrid1 IsNot Nothing And DisplayMode = EnumDisplayMode.Grid
    End Function

    Public Property SuspendSubscriptionRemoval As Boolean

    ''' <summary>
    ''' Records whether the current binding also requested the option's underlying stock, so
    ''' RemoveSubscription releases exactly what Bind requested.
    ''' </summary>
    Private _underlierSubscribed As Boolean

    ''' <summary>
    ''' An invalid bound quote is skipped, so neither it nor its underlier is unsubscribed.
    ''' SuspendSubscriptionRemoval lets a caller keep the data alive, for example across a Dispose.
    ''' </summary>
    Private Sub RemoveSubscription()
        If SuspendSubscriptionRemoval = True Then Exit Sub

        If BindedQuote IsNot Nothing AndAlso (Not BindedQuote.IsValid) Then Exit Sub
        If BindedQuote IsNot Nothing Then
            MasterHolder.GetMaster.DataManager.UnSubscribe(BindedQuote, ItemGUID)
            If BindedQuote.IsOption = True Then
                ' Set by Bind when it requested the underlier.
                If _underlierSubscribed = True Then
                    MasterHolder.GetMaster.DataManager.UnSubscribe(New Quote(BindedQuote.optionUnderlier, Quote.Enumtype.Stock), ItemGUID)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Null, invalid, or same-as-current quotes are ignored, so rebinding the same quote does not
    ''' resubscribe. The old subscription must be removed before BindedQuote is replaced, because
    ''' RemoveSubscription reads BindedQuote.
    ''' </summary>
    Friend Sub Bind(q As Quote)
        If q Is Nothing Then Exit Sub
        If Not q.IsValid Then Exit Sub
        If BindedQuote IsNot Nothing Then If BindedQuote.IsTheSame(q) Then Exit Sub
        RemoveSubscription()
        BindedQuote = q.Copy
        _underlierSubscribed = False
        MasterHolder.GetMaster.DataManager.AddToRequest(BindedQuote.Copy, ItemGUID)
        ' The pool is attached only once. Later binds just change the filter on the same view.
        If _view.Source Is Nothing Then
            _view.Source = MasterHolder.GetMaster.DataManager.PoolOfQuotes.Items
        End If
        _filter.Clear()
        _filter.Add(BindedQuote.Copy)
        ' The underlier is requested only for options shown in Grid mode when
        ' IgnoreStockDataAssociatedWithOption is false. The grid then shows two rows, the option
        ' and its stock. Switching the mode later does not re-run this check.
        If q.IsOption = True Then
            If (DisplayMode = EnumDisplayMode.Grid) = True And IgnoreStockDataAssociatedWithOption = False Then
                Dim u As New Quote(q.optionUnderlier, Quote.Enumtype.Stock)
                MasterHolder.GetMaster.DataManager.AddToRequest(u, ItemGUID)
                _underlierSubscribed = True
                _filter.Add(u.Copy)
                u = Nothing
            End If
        End If
        _view.View.Filter = AddressOf _filter.IsFiltered
        DataContext = _view.View
        ' Puts the first row that passes the filter into focus as the current item for bindings on
        ' the DataContext.
        _view.View.MoveCurrentToFirst()

        UpdateView(BindedQuote)
    End Sub

    ''' <summary>
    ''' Strips every "$" and then renames two index symbols for display. For example, "$SPX" becomes
    ''' "SPX" and then "S&amp;P 500", while "$ABC" just becomes "ABC".
    ''' </summary>
    Private Function CleanSymbolText(Symbol_ As String) As String
        Symbol_ = Symbol_.Replace("$", "")
        Select Case Symbol_
            Case "COMPX" : Return "NASDAQ"
            Case "SPX" : Return "S&P 500"
        End Select
        Return Symbol_
    End Function
    ''' <summary>
    ''' Formats with two decimals, a leading zero, a minus sign rather than parentheses, and no
    ''' digit grouping, then drops a "$" symbol. For example, 0.5 gives "0.50" under a culture that
    ''' uses "$".
    ''' </summary>
    Private Function _ConvertCurrency(A As Single) As String
        Return FormatCurrency(A, 2, TriState.True, TriState.False, TriState.False).ToString.Replace("$", "")
    End Function
    Friend Event OnUpdateView(q As Quote)

    ''' <summary>
    ''' Dispatches on the stored mode. NoneSet updates no panel but still raises OnUpdateView. Any
    ''' exception from an update or from an event handler is swallowed, so when one throws,
    ''' OnUpdateView is not raised for that quote.
    ''' </summary>
    Friend Sub UpdateView(q As Quote)
        Try
            If q Is Nothing Then Exit Sub
            Select Case _eDisplayMode
                Case EnumDisplayMode.Big_OrderView : Me.UpdateBigView(q)
                Case EnumDisplayMode.Small_Horizontal : Me.UpdateSmallView(q)
                Case EnumDisplayMode.Medium_View : Me.UpdateMediumView(q)
                Case EnumDisplayMode.Grid : Me.UpdateGrid()
                Case EnumDisplayMode.Minimum_View : Me.UpdateMinimumView(q)
            End Select
            RaiseEvent OnUpdateView(q)
        Catch

        End Try
    End Sub

    Public Sub Configure()
        GridManager.ConfigureGridColumns(DataGrid1, New Quote, Me)

    End Sub

    Private WithEvents DataGrid1 As DataGrid
    Private WithEvents gm As New GridManager
    Private WeakReference_DataGrid As WeakReference

    Friend ReadOnly Property Grid As DataGrid
        Get
            Return DataGrid1
        End Get
    End Property

    ''' <summary>
    ''' Builds the grid lazily on first use, adds it to PanelDataGrid, and gives it default quote
    ''' columns if none exist yet. Later calls keep the existing grid and its columns.
    ''' </summary>
    Friend Sub UpdateGrid()
        Try
            If DataGrid1 Is Nothing Then
                DataGrid1 = New DataGrid
                WeakReference_DataGrid = New WeakReference(DataGrid1)
                With PanelDataGrid
                    .Visibility = Visibility.Visible
                    .Children.Add(DataGrid1)
                End With
                GridManager.SetStyle(DataGrid1)

                With DataGrid1
                    .VerticalScrollBarVisibility = Controls.ScrollBarVisibility.Hidden
                    .HorizontalScrollBarVisibility = Controls.ScrollBarVisibility.Hidden
                    .HeadersVisibility = DataGridHeadersVisibility.Column
                    .ItemsSource = Nothing
                    .AutoGenerateColumns = False
                    .CanUserSortColumns = False
                    .IsReadOnly = True

                End With
                If DataGrid1.Columns.Count = 0 Then
                    Dim Q As New Quote
                    gm.ApplyBindedColumnsWithIntercept(DataGrid1, Q, Q.GetDefaultColumns)
                    Q = Nothing
                End If
            End If
        Catch ex As Exception

        End Try
        ' This runs on every call. A CollectionViewSource has no View until its Source is set, so
        ' a grid created before Bind, for example from LoadLayout, gets its rows on the next call
        ' after binding.
        If DataGrid1.ItemsSource Is Nothing Then
            DataGrid1.ItemsSource = _view.View
        End If
    End Sub

    Friend Sub UpdateSmallView(q As Quote)
        If q Is Nothing Then Exit Sub
        Title.Text = CleanSymbolText(q.symbol)
    End Sub

    Friend Sub UpdateMediumView(q As Quote)
        If q Is Nothing Then Exit Sub
        TitleMedium.Text = CleanSymbolText(q.symbol)
    End Sub

    Friend Sub UpdateMinimumView(q As Quote)
        If q Is Nothing Then Exit Sub
        TitleMinimum.Text = CleanSymbolText(q.symbol)
    End Sub

    ''' <summary>
    ''' Only turns a Hidden panel Visible. A Collapsed panel is left alone, so this never overrides
    ''' UpdateVisibility.
    ''' </summary>
    Friend Sub UpdateBigView(q As Quote)

        If PanelBigView.Visibility <> Visibility.Collapsed Then
            PanelBigView.Visibility = Visibility.Visible
        End If
    End Sub

    Private Sub QuoteView_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        Try
            ' In the big view, the panel follows the control's new size, and each axis can be
            ' switched off separately. In Grid mode only the width follows.
            If _eDisplayMode = EnumDisplayMode.Big_OrderView Then
                If DynamicallyAdjustSize Then
                    If DynamicallyAdjustWidthSize Then
                        PanelBigView.Width = e.NewSize.Width
                    End If
                    If DynamicallyAdjustHeightSize Then
                        PanelBigView.Height = e.NewSize.Height
                    End If
                End If
            End If
            If _eDisplayMode = EnumDisplayMode.Grid Then
                If DataGrid1 IsNot Nothing Then
                    DataGrid1.Width = e.NewSize.Width
                End If
            End If
        Catch

        End Try
    End Sub

#Region "IDisposable Support"
    Private isDisposed As Boolean
    ''' <summary>
    ''' Runs its cleanup once and marks the control disposed even when disposing is False.
    ''' RemoveSubscription must run before BindedQuote is cleared, since it needs the quote. The
    ''' filter is detached before the pool source is dropped.
    ''' </summary>
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not Me.isDisposed Then
            If disposing Then
                PanelDataGrid.Children.Clear()
                gm = Nothing
                RemoveSubscription()
                ' Also releases anything the pool holds under this GUID, even when
                ' SuspendSubscriptionRemoval kept the quote subscription.
                MasterHolder.GetMaster.DataManager.PoolOfQuotes.UnSubscribe(ItemGUID)


                If _view.View IsNot Nothing Then
                    _view.View.Filter = Nothing
                End If
                If _view.Source IsNot Nothing Then
                    _view.Source = Nothing
                End If

                WeakReference_Collection_View.Target = Nothing
                WeakReference_Collection_View = Nothing
                _view = Nothing
                _filter = Nothing
                DataGrid1 = Nothing
                BindedQuote = Nothing
            End If
        End If
        Me.isDisposed = True
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
    Public Event OnGridSizeChange()
    ''' <summary>
    ''' Only clicks on cells whose data is a BaseAbstract are reported. If that object is not a
    ''' Quote, the conversion fails inside the Try and no event is raised. The selection is cleared
    ''' afterwards so no row stays highlighted.
    ''' </summary>
    Private Sub DataGrid1_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles DataGrid1.MouseLeftButtonDown
        If TypeOf e.OriginalSource.DataContext IsNot BaseAbstract Then Exit Sub
        Try
            Dim ActualSelectedQuote As Quote = e.OriginalSource.DataContext
            If ActualSelectedQuote IsNot Nothing Then
                RaiseEvent OnGridSelectionChangedByMouse(ActualSelectedQuote)
            End If
        Catch
        End Try
        DataGrid1.SelectedItem = Nothing
    End Sub

    Private Sub DataGrid_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles DataGrid1.SelectionChanged

    End Sub

    ''' <summary>
    ''' Lets the host resize around the grid whenever the grid's own size changes.
    ''' </summary>
    Private Sub Datagrid1_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles DataGrid1.SizeChanged
        RaiseEvent OnGridSizeChange()
    End Sub

    ''' <summary>
    ''' Rebuilds the grid's columns from the committed column choice, using an empty Quote as the
    ''' column template.
    ''' </summary>
    Public Sub OnColumnConfigureCommit(a As ItemInOrOutManager) Implements IColumnConfigure.OnColumnConfigureCommit
        GridManager.ApplyBindedColumns(DataGrid1, New Quote, a)
        a = Nothing
    End Sub

    ''' <summary>
    ''' The saved mode defaults to 0 (NoneSet) when the attribute is absent. Assigning DisplayMode
    ''' reruns UpdateVisibility. In Grid mode the grid is created first so the saved column info can
    ''' be applied to it.
    ''' </summary>
    Public Sub LoadLayout(e As System.Xml.Linq.XElement) Implements ILayout.LoadLayout

        If e.Element(SuperSubBaseAbstract.GetXElementName(Me)) Is Nothing Then Exit Sub
        Dim el As System.Xml.Linq.XElement = e.Element(SuperSubBaseAbstract.GetXElementName(Me))
        DisplayMode = SuperSubBaseAbstract.LoadAttributeShared(el, "DisplayMode", 0)
        If _eDisplayMode = EnumDisplayMode.Grid Then
            UpdateGrid()
            gm.ApplyBindedColumnsWithIntercept(DataGrid1, New Quote, GridManager.LoadColumnInfo(DataGrid1, el))
        End If
    End Sub


    ''' <summary>
    ''' Always writes the mode. Column info is written only when Grid mode is active and the grid
    ''' already exists.
    ''' </summary>
    Public Sub SaveLayout(e As System.Xml.Linq.XElement) Implements ILayout.SaveLayout

        Dim r As System.Xml.Linq.XElement = SuperSubBaseAbstract.CreateNewXElement(Me)
        SuperSubBaseAbstract.SaveAttributeShared(r, "DisplayMode", DisplayMode)
        If DisplayMode = EnumDisplayMode.Grid Then
            If DataGrid1 IsNot Nothing Then
                r.Add(GridManager.SaveColumnInfo(DataGrid1))
            End If
        End If
        e.Add(r)
    End Sub

    ''' <summary>
    ''' Forwards the GridManager event raised before bound columns are added to the shared template
    ''' attacher. C is passed through ByRef, so the attacher's change to it reaches the event's
    ''' caller.
    ''' </summary>
    Private Sub Attach_Quote_Templates(A As DataGrid, B As GridManagerColumnBindArgument,
                                       ByRef C As Boolean) Handles gm.BeforeAddBindedColumns
        GridManager.Attach_Quote_Templates(A, B, C)
    End Sub

End Class
