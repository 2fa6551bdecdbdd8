' Shows the application's account groups in an editable DataGrid and lets the user add, remove and
' edit them. The grid is bound through a CollectionViewSource whose source is the shared
' account-group data pool, so it reflects that collection directly. Add, remove and save requests
' all go through Master.Applications.Account. Grid columns and sort order are stored in an
' XElement and read back from it through GridManager, and Dispose detaches the grid and the view
' from the pool.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports garleDor.Core
Imports garleDor.Abstracts
Imports garleDor.Data.DataContainers
Imports garleDor.Interfaces.Control_Interfaces
Imports garleDor.Interfaces

Public NotInheritable Class AccountWorkGroupList
    Implements ILayout, IDisposable

    Private _currentgroup As AccountGroup

    Private _groupRef As WeakReference
    Private _cvsGroups As New CollectionViewSource
    Private _columnInfos As New List(Of DataColumn)

    Private _baseFilter As New BaseFilter

    Private _master As MasterApplication
    Private ReadOnly Property Master As MasterApplication
        Get
            ' Resolved on first use and then cached; Dispose sets it back to Nothing, so a later
            ' access resolves it again.
            If _master Is Nothing Then _master = A.MasterHolder.GetMaster
            Return _master
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        ' Init uses DataGrid1, so it has to run after InitializeComponent has created the
        ' controls.
        Init()
    End Sub

    Public Sub LoadLayout(ByVal e As XElement) Implements ILayout.LoadLayout

        LoadLayoutA(e)
    End Sub

    ' Abrir archivo fab
    Private Sub LoadLayoutA(e As XElement)

        _columnInfos = GridManager.LoadColumnInfo(DataGrid1, e)

        ' Existing sort descriptions are cleared first so that the loaded ones replace them rather
        ' than being added to them. View is only non-null once Init has set the source.
        Me._cvsGroups.View.SortDescriptions.Clear()
        GridManager.LoadSortInfo(DataGrid1, e, Me._cvsGroups.View.SortDescriptions)
    End Sub

    ' Gardar archivo fab
    Public Sub SaveLayout(ByVal e As XElement) Implements ILayout.SaveLayout
        SaveLayoutA(e)
    End Sub

    Private Sub SaveLayoutA(e As XElement)


        ' Column info is added before sort info; LoadLayoutA reads both back from the same
        ' element.
        e.Add(GridManager.SaveColumnInfo(DataGrid1))
        e.Add(GridManager.SaveSortInfo(DataGrid1))

    End Sub

    Private Sub FitToSize()

        ' Any exception is swallowed. For example, with LayoutRoot 800 wide and StackPanel2 120
        ' wide the grid gets 680; if the panel were wider than the root, the negative width would
        ' throw and be ignored here.
        Try
            Dim _width = CSng(LayoutRoot.ActualWidth)
            Dim _height = CSng(LayoutRoot.ActualHeight)

            DataGrid1.Width = _width - StackPanel2.ActualWidth
            DataGrid1.Height = _height
        Catch ex As Exception

        End Try

    End Sub

    Private Sub Init()

        _groupRef = New WeakReference(DataGrid1)

        ' The grid is only configured when it has no items source yet.
        If DataGrid1.ItemsSource Is Nothing Then

            DataGrid1.AutoGenerateColumns = False
            DataGrid1.CanUserReorderColumns = False
            GridManager.ApplyBindedColumns(DataGrid1, New AccountGroup, (New AccountGroup).GetDefaultColumns)

            Dim cols = DataGrid1.Columns.ToList
            ' Every column except the one headed "AccountsInGroup" is made editable.
            cols.ForEach(Sub(c) If Not c.Header = "AccountsInGroup" Then c.IsReadOnly = False)

            _cvsGroups.Source = Master.DataManager.AppPools(DataPoolManager.EnumAppDataContainers.App_Account_Groups)

            DataGrid1.ItemsSource = _cvsGroups.View

        End If

        FitToSize()
    End Sub

    Private Sub btnAddGroup_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnAddGroup.Click
        Master.Applications.Account.AddNewGroup()
    End Sub
    Private Sub btnRemoveGroup_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnRemoveGroup.Click
        ' The selection is copied into a separate list first, so removals that may change
        ' SelectedItems do not happen while it is being enumerated.
        If DataGrid1.SelectedItems.Count > 0 Then
            Dim newList As New List(Of AccountGroup)
            For Each record As AccountGroup In DataGrid1.SelectedItems
                newList.Add(CType(record.Copy, AccountGroup))
            Next

            newList.ForEach(Sub(r) Master.Applications.Account.RemoveGroup(r))
            newList = Nothing
        End If
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Sub Dispose(ByVal disposing As Boolean)
        ' Repeated calls do nothing after the first, because disposedValue stays True.
        If Not disposedValue Then
            If disposing Then

                _cvsGroups.Source = Nothing
                _groupRef = Nothing

                DataGrid1.ItemsSource = Nothing
                _master = Nothing
                GC.Collect()
            End If
        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


    ''' <summary>
    ''' Every resize recomputes the grid size from the current layout.
    ''' </summary>
    Private Sub AccountWorkGroupList_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        FitToSize()
    End Sub

    ''' <summary>
    ''' CellEditEnding also fires for cancelled edits, so a save is queued for every edit that ends.
    ''' </summary>
    Private Sub DataGrid1_CellEditEnding(sender As Object, e As Controls.DataGridCellEditEndingEventArgs) Handles DataGrid1.CellEditEnding
        ' Each time a cell edit ends, all groups are saved once the edited value is committed.
        Dispatcher.BeginInvoke(New Action(Sub() Master.Applications.Account.SaveAccountGroups()), System.Windows.Threading.DispatcherPriority.Background)
    End Sub
End Class
