' A read-only grid that lists ErrorsItems. SetErrors refills one observable collection, copying at
' most MaxErrorsToDisplay entries and recording the full count. That collection is bound to the
' grid through a CollectionViewSource only once, on the first call. The grid is hidden while the
' list is empty. TotalErrors and TotalErrorsDisplayed report the full count and the shown count.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports garleDor.Abstracts
Public NotInheritable Class ErrorsView : Implements IDisposable

    Private resultCVS As New CollectionViewSource
    Private disposed As Boolean

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' The grid is set up in code as a fixed, read-only list: one selected row, generated
        ' columns, and sorting and resizing allowed but no column reordering.
        With DataGrid1
            .HeadersVisibility = DataGridHeadersVisibility.Column
            .AutoGenerateColumns = True
            .GridLinesVisibility = DataGridGridLinesVisibility.All
            .IsReadOnly = True
            .SelectionMode = DataGridSelectionMode.Single
            .MinColumnWidth = 16.0R
            .AlternatingRowBackground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White)
            .FontSize = 10.0R
            .AllowDrop = False
            .ColumnHeaderHeight = 20.0R
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
            .HorizontalScrollBarVisibility = Windows.Controls.ScrollBarVisibility.Hidden
            .CanUserReorderColumns = False
            .CanUserResizeColumns = True
            .CanUserSortColumns = True
        End With

    End Sub

    ''' <summary>
    ''' Refilled in place rather than replaced, so the grid bound to it sees changes through the
    ''' collection's notifications without rebinding.
    ''' </summary>
    Private _items As New ObservableCollection(Of ErrorsItems)

    ''' <summary>
    ''' Counts only the displayed entries, so after SetErrors with an empty list this is False.
    ''' </summary>
    Public ReadOnly Property HasErrors As Boolean
        Get
            Return _items.Count > 0
        End Get

    End Property
    ''' <summary>
    ''' Zero or a negative value means no limit.
    ''' </summary>
    Public Property MaxErrorsToDisplay As Integer = 0

    Public ReadOnly Property TotalErrorsDisplayed As Integer
        Get
            ' For example, 120 errors with a limit of 50 gives 50. With the limit left at 0, this
            ' gives the total.
            Return If(MaxErrorsToDisplay > 0, Math.Min(_TotalErrors, MaxErrorsToDisplay), _TotalErrors)
        End Get
    End Property

    Dim _TotalErrors As Integer
    Public ReadOnly Property TotalErrors As Integer
        Get
            Return _TotalErrors
        End Get
    End Property


    Friend Sub SetErrors(t As List(Of ErrorsItems))
        _items.Clear()
        ' With a limit of 50 and 120 errors, entries are added until the collection holds 50 and
        ' the rest are skipped. With 0 the first test is False, so every entry is added.
        t.ForEach(Sub(a) If Not (MaxErrorsToDisplay > 0 And _items.Count >= MaxErrorsToDisplay) Then _items.Add(New ErrorsItems(a)))

        ' Records the full input count, not the number shown.
        _TotalErrors = t.Count

        ' Binding happens only on the first call. Later calls reuse the view over the same
        ' collection.
        If DataGrid1.ItemsSource Is Nothing Then
            resultCVS.Source = _items
            DataGrid1.ItemsSource = resultCVS.View

        End If
        DataGrid1.MinWidth = 100.0R
        DataGrid1.Visibility = If(t.Count > 0, Visibility.Visible, Visibility.Collapsed)

    End Sub

    Protected Overloads Sub Dispose(disposing As Boolean)

        If Not (disposed) Then
            If disposing Then
            End If
            ' Runs whether or not disposing is True. It releases the view source and the
            ' collection, so SetErrors must not run after disposal.
            resultCVS.Source = Nothing
            resultCVS = Nothing
            _items.Clear()
            _items = Nothing
            LayoutRoot.Children.Clear()
        End If
        disposed = True
    End Sub
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
