' Splits a set of columns, each a key and a title, into an "in" list of columns in use and an
' "out" list of the rest, and lets the user move highlighted entries between the two. Both list
' boxes show filtered, sorted views over one shared collection of DataColumnRep, and the Selected
' flag alone decides which list an entry appears in. LoadColumns must run first, because it fills
' the collection and binds the list boxes. After that, the move buttons flip Selected and rebuild
' the views, and SaveCommitChanges tells the parent, which can then read SourceInItems.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Collections.ObjectModel
Imports System.Windows.Data
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.Win32
Imports System.Xml.Serialization

Public NotInheritable Class ItemInOrOutManager : Inherits UserControl : Implements IDisposable
#Region "Props"
    ''' <summary>
    ''' SaveCommitChanges raises this event first and OnSourceChangeCommit second, passing the
    ''' control so a handler can read SourceInItems.
    ''' </summary>
    Public Event OnSourceChange(e As ItemInOrOutManager)
    Public Event OnSourceChangeCommit(e As ItemInOrOutManager)
    Private _bSortExcludedItems As Boolean = True
    Private _iFrozenColumnCount As Integer
    ''' <summary>
    ''' This is the single store behind both lists, so each entry sits in exactly one list at a
    ''' time, as chosen by its Selected value.
    ''' </summary>
    Private _ObservableDataColumnRepCollection As New System.Collections.ObjectModel.ObservableCollection(Of DataColumnRep)
    ''' <summary>
    ''' View feeds LayoutsListIn with Selected entries sorted by Order, and ViewOut feeds
    ''' LayoutsListOut with unselected entries sorted by Title.
    ''' </summary>
    Private View As New CollectionViewSource
    Private ViewOut As New CollectionViewSource
    Private _bSortIncludedItems As Boolean
    Private disposed As Boolean = False
#End Region

    Public Property FrozenColumnCount() As Integer
        Get
            Return _iFrozenColumnCount
        End Get
        Set(value As Integer)
            _iFrozenColumnCount = value
        End Set
    End Property
    Public Property SortExcludedItems() As Boolean
        Get
            Return _bSortExcludedItems
        End Get
        Set(value As Boolean)
            _bSortExcludedItems = value
        End Set
    End Property
    Public Property SortIncludedItems() As Boolean
        Get
            Return _bSortIncludedItems
        End Get
        Set(value As Boolean)
            _bSortIncludedItems = value
        End Set
    End Property
    ''' <summary>
    ''' Ordering by DisplayIndex makes the dictionary follow the grid's on-screen column order, and
    ''' LoadColumns numbers the in list from that order. Columns without a SortMemberPath are
    ''' skipped, and only the first column with a given path is kept.
    ''' </summary>
    Public Function Convert(InUseItems As ObservableCollection(Of DataGridColumn)) As Dictionary(Of String, String)
        Dim bndleViewable As New Dictionary(Of String, String)
        For Each DataGridColumn As DataGridColumn In InUseItems.OrderBy(Function(col As DataGridColumn) col.DisplayIndex)
            If DataGridColumn.SortMemberPath IsNot Nothing Then
                If Not bndleViewable.ContainsKey(DataGridColumn.SortMemberPath) Then
                    bndleViewable.Add(DataGridColumn.SortMemberPath, DataGridColumn.Header)
                End If
            End If
        Next
        Return bndleViewable
    End Function
    Public Function GetRemaining(all As Dictionary(Of String, String), InUseItems As ObservableCollection(Of DataGridColumn)) As Dictionary(Of String, String)
        'convert to dictionary object 
        Dim InUseItems_Dictionary As New Dictionary(Of String, String)
        For Each DataGridColumn As DataGridColumn In InUseItems
            If InUseItems_Dictionary.ContainsKey(DataGridColumn.SortMemberPath) = False Then
                InUseItems_Dictionary.Add(DataGridColumn.SortMemberPath, DataGridColumn.Header)
            End If
        Next
        Return GetRemaining(all, InUseItems_Dictionary)
    End Function
    ''' <summary>
    ''' The VB comparison with Nothing treats Nothing and "" as equal, so entries whose title is
    ''' null or empty are dropped along with keys already in use.
    ''' </summary>
    Public Function GetRemaining(all As Dictionary(Of String, String), InUseItems As Dictionary(Of String, String)) As Dictionary(Of String, String)
        Dim filtered As New Dictionary(Of String, String)
        For Each kvp As KeyValuePair(Of String, String) In all
            If Not InUseItems.ContainsKey(kvp.Key) Then
                If kvp.Value <> Nothing Then filtered.Add(kvp.Key, kvp.Value)
            End If
        Next
        Return filtered
    End Function

    Public Sub SaveCommitChanges()
        _NotifyParentOfSourceChange()
        RaiseEvent OnSourceChangeCommit(Me)
    End Sub
    Private Sub _NotifyParentOfSourceChange()
        RaiseEvent OnSourceChange(Me)
    End Sub
    ''' <summary>
    ''' Reads the in list's current view, so keys come out in Order sequence; entries with an empty
    ''' or null title are left out.
    ''' </summary>
    Public ReadOnly Property SourceInItems() As Dictionary(Of String, String)
        Get
            Dim InItems As New Dictionary(Of String, String)
            For Each row As DataColumnRep In LayoutsListIn.Items
                If row.Title <> Nothing Then InItems.Add(row.Key, row.Title)
            Next
            Return InItems
        End Get
    End Property
    Public Property ListHeight() As Single
        Get
            ' The getter returns the rendered ActualHeight, while the setter sets the requested
            ' Height of both lists.
            Return CType(LayoutsListIn.ActualHeight, Single)
        End Get
        Set(value As Single)
            LayoutsListIn.Height = value
            LayoutsListOut.Height = value
        End Set
    End Property
    ''' <summary>
    ''' The collection is not cleared here, so every call appends entries to any already loaded.
    ''' </summary>
    Public Sub LoadColumns(all As Dictionary(Of String, String), InUseItems As ObservableCollection(Of DataGridColumn))
        ' Columns not in use go in unselected with Order 0; the out view sorts them by Title, so
        ' Order has no effect there.
        For Each kvp As KeyValuePair(Of String, String) In GetRemaining(all, Convert(InUseItems))
            If kvp.Value <> Nothing Then
                _ObservableDataColumnRepCollection.Add(New DataColumnRep(kvp.Value, kvp.Key, False, 0))
            End If
        Next
        'handle added items in correct sequential order
        Dim index As Integer
        ' Columns in use are numbered from 1 in display order. For example, keys A, B and C with
        ' DisplayIndex 2, 0 and 1 get Orders 3, 1 and 2.
        For Each kvp As KeyValuePair(Of String, String) In Convert(InUseItems)
            If kvp.Value <> Nothing Then
                index += 1
                _ObservableDataColumnRepCollection.Add(New DataColumnRep(kvp.Value, kvp.Key, True, index))
            End If
        Next
        'notify and assign views
        UpdateDateSource()
        LayoutsListIn.ItemsSource = View.View
        LayoutsListOut.ItemsSource = ViewOut.View
    End Sub
    ''' <summary>
    ''' Order raises no change notification, so reassigning the sort descriptions and filters here
    ''' is what makes both views re-sort and re-filter after a move.
    ''' </summary>
    Public Sub UpdateDateSource()
        View.Source = _ObservableDataColumnRepCollection
        ViewOut.Source = _ObservableDataColumnRepCollection
        View.View.SortDescriptions.Clear()
        ViewOut.View.SortDescriptions.Clear()
        View.View.SortDescriptions.Add(New ComponentModel.SortDescription("Order", ComponentModel.ListSortDirection.Ascending))
        ViewOut.View.SortDescriptions.Add(New ComponentModel.SortDescription("Title", ComponentModel.ListSortDirection.Ascending))
        View.View.Filter = Function(A As DataColumnRep) A.Selected
        ViewOut.View.Filter = Function(A As DataColumnRep) Not A.Selected
        ' Renumbers the in list after the views are rebuilt. On the first call from LoadColumns,
        ' ItemsSource is assigned only after this call, so the Orders 1..n set by LoadColumns stay
        ' in place.
        _ResetOrder()
    End Sub
    Public Property ListWidth() As Single
        Get
            ' This returns Width rather than ActualWidth, so it holds NaN until a width has been
            ' set.
            Return CType(LayoutsListIn.Width, Single)
        End Get
        Set(value As Single)
            LayoutsListIn.Width = value
            LayoutsListOut.Width = value
        End Set
    End Property
    ''' <summary>
    ''' Walks LayoutsListIn.Items, which is the sorted and filtered in view, and renumbers it 0..n-1
    ''' so the Orders have no gaps.
    ''' </summary>
    Private Sub _ResetOrder()
        Dim idx As Integer
        For Each itm As DataColumnRep In LayoutsListIn.Items
            itm.Order = idx
            idx += 1
        Next
    End Sub
    ''' <summary>
    ''' Entries moving in are placed after the current in list, in highlight order. For example,
    ''' with three in entries (Orders 0 to 2), two entries moving in get Orders 3 and 4. Entries
    ''' moving out keep their Order, which the Title sort ignores.
    ''' </summary>
    Private Sub SwapColumns(LB As ListBox)
        _ResetOrder()
        Dim ndx As Int32 = 0
        For Each itm As DataColumnRep In LB.SelectedItems
            If Not itm.Selected Then
                itm.Order = LayoutsListIn.Items.Count + ndx
                ndx += 1
            End If
            ' Flags are only marked during this pass. Selected is flipped in a second pass over
            ' the whole collection, so no entry changes lists until every highlighted entry has
            ' been marked.
            itm.Mark()
        Next
        For Each itm As DataColumnRep In _ObservableDataColumnRepCollection
            ' ToggleMarked flips only entries marked in the loop above, and the Selected setter
            ' then clears each flag so a later swap won't flip it again.
            itm.ToggleMarked()
        Next
        UpdateDateSource()
    End Sub
    Private Sub MoveOut()
        SwapColumns(LayoutsListOut)
    End Sub
    Private Sub MoveIn()
        SwapColumns(LayoutsListIn)
    End Sub

    Private Sub btnMove_In_Click(sender As Object, e As RoutedEventArgs) Handles btnMove_In.Click
        ' MoveOut swaps the entries highlighted in LayoutsListOut, which brings them into the in
        ' list.
        MoveOut()
    End Sub
    Private Sub btnMove_Out_Click(sender As Object, e As RoutedEventArgs) Handles btnMove_Out.Click
        MoveIn()
    End Sub
    Private Sub btnMoveUp_Click(sender As Object, e As RoutedEventArgs) Handles btnMoveDown.Click, btnMoveUp.Click
    End Sub
    ''' <summary>
    ''' The disposed flag is set even when disposing is False; that path releases nothing.
    ''' </summary>
    Protected Sub Dispose(disposing As Boolean)
        If Not disposed Then
            If disposing Then
                _ObservableDataColumnRepCollection.Clear()
                View.View.SortDescriptions.Clear()
                ViewOut.View.SortDescriptions.Clear()
                View = Nothing
                ViewOut = Nothing
            End If
        End If
        disposed = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
''' <summary>
''' Represents one column inside ItemInOrOutManager: Key holds the column's SortMemberPath, Title
''' holds its header text, Selected says whether it is in use, and Order sets its position in the in
''' list.
''' </summary>
<Bindable(True)>
Public NotInheritable Class DataColumnRep : Implements INotifyPropertyChanged

    Public Sub New(iTitle As String, iKey As String, iSelected As Boolean, iOrder As Integer)
        Title = iTitle
        Key = iKey
        Selected = iSelected
        Order = iOrder
    End Sub
    <Bindable(True)>
    Public Property Title As String
    <Bindable(True)>
    Public Property Key As String
    <Bindable(True)>
    Public Property Order As Single
    <Bindable(True)>
    Public Property Selected As Boolean
        Get
            Return _bSelected
        End Get
        Set(value As Boolean)
            ' Setting Selected directly also clears any pending mark, so only the Mark followed by
            ' ToggleMarked sequence flips an entry.
            _bSelected = value
            _UpdateFlag = False
            ' Selected is the only property here that raises PropertyChanged; Title, Key and Order
            ' change silently.
            NotifyPropertyChanged("Selected")
        End Set
    End Property
    Public Sub Mark()
        _UpdateFlag = True
    End Sub
    Public Sub ToggleMarked()
        If _UpdateFlag Then Selected = Not Selected
    End Sub
    Private _bSelected As Boolean
    Private _UpdateFlag As Boolean
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub NotifyPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
