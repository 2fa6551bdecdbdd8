Imports garleDor.Abstracts
Imports garleDor.Interfaces

''' <summary>
''' Tool host of the account view (UIApplication.EnumTools.Account_View): the positions of the
''' account chosen in its selector. Opened as Orders_View (EnumDisplayMode.OrderView) it lists that
''' account's orders instead. MarketToolsWorkspace creates it by name, or directly for Orders_View.
''' </summary>
Partial Public NotInheritable Class gsTT_Account_View
    Inherits UserControl
    Implements ILayout, IWindowsSetup, ISubscribe, IDisposable

    ''' <summary>
    ''' AccountView lists the account's positions, OrderView its orders; the mode picks the grid's
    ''' columns, the request sent, the pool bound, the window title and whether the grid's context
    ''' menu shows.
    ''' </summary>
    Public Enum EnumDisplayMode
        AccountView
        OrderView
    End Enum

    ''' <summary>
    ''' A new GUID per instance; ShowAccount makes its requests under this key.
    ''' </summary>
    Public Property ItemGUID As String Implements ISubscribe.ItemGUID

    Private _DisplayMode As EnumDisplayMode
    Private WithEvents AccountSelector1 As AccountSelector
    Private WithEvents gm As New GridManager
    ''' <summary>
    ''' Set at the start of Dispose, so a second call returns at once.
    ''' </summary>
    Private isDisposing As Boolean

    Public Sub New()
        ' Without a mode the view shows positions.
        Me.New(EnumDisplayMode.AccountView)
    End Sub

    ''' <summary>
    ''' _DisplayMode is set before ApplyColumns because ApplyColumns reads it to choose the row
    ''' type.
    ''' </summary>
    Public Sub New(DisplayMode As EnumDisplayMode)
        InitializeComponent()
        ItemGUID = Guid.NewGuid.ToString
        _DisplayMode = DisplayMode
        GridManager.SetStyle(DataGrid1)
        ApplyColumns()
        ' The selector is inserted at index 0 so it comes first in ControlsStack.
        AccountSelector1 = New AccountSelector(True, False)
        With AccountSelector1
            .VerticalAlignment = VerticalAlignment.Center
            .LoadAccountsList()
        End With
        ControlsStack.Children.Insert(0, AccountSelector1)
    End Sub

    Private Sub ApplyColumns()
        ' The cancel and modify menu is shown only for orders, since both act on the selected
        ' OrderList.
        DataGrid1.ContextMenu.Visibility = UIHelper.ToVisibilityCollasped(_DisplayMode = EnumDisplayMode.OrderView)
        If _DisplayMode = EnumDisplayMode.OrderView Then
            ' A fresh OrderList (or AccountPosition) is the template whose default columns are
            ' bound.
            gm.ApplyBindedColumnsWithIntercept(DataGrid1, New OrderList, New OrderList().GetDefaultColumns)
        Else
            gm.ApplyBindedColumnsWithIntercept(DataGrid1, New AccountPosition, New AccountPosition().GetDefaultColumns)
        End If
    End Sub

    ''' <summary>Binds the grid to the selected account's pool (orders or positions) and asks the broker for a fresh copy.</summary>
    Private Sub ShowAccount()
        ' With no selection, or a selection that is not an Account, the grid is emptied.
        Dim acc = TryCast(AccountSelector1.GetSelectedAccount, Account)
        If acc Is Nothing Then
            DataGrid1.ItemsSource = Nothing
            Exit Sub
        End If
        With MasterHolder.GetMaster.DataManager
            If _DisplayMode = EnumDisplayMode.OrderView Then
                ' The request goes under this view's ItemGUID, and the grid shows the pool's Items
                ' kept for the account's accountID.
                .AddToRequest(New OrderListRequest(acc), ItemGUID)
                DataGrid1.ItemsSource = .PoolOfOrderList(acc.accountID).Items
            Else
                .AddToRequest(New AccountPositionRequest(acc), ItemGUID)
                DataGrid1.ItemsSource = .PoolOfAccountPositions(acc.accountID).Items
            End If
        End With
    End Sub

    Private Sub AccountSelector1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles AccountSelector1.SelectionChanged
        ShowAccount()
    End Sub

    ''' <summary>The orders' action menu: the selected order is cancelled or opened for modification (OrderApplication.ProcessCommand).</summary>
    Private Sub CancelOrder_Click(sender As Object, e As RoutedEventArgs)
        MasterHolder.GetMaster.Applications.Order.ProcessCommand(TryCast(DataGrid1.SelectedItem, OrderList), OrderCommand.EnumOrderCommands.Cancel, Data.DataContainers.DataPoolManager.EnumServicesSubTypes.OrderList)
    End Sub

    Private Sub ModifyOrder_Click(sender As Object, e As RoutedEventArgs)
        MasterHolder.GetMaster.Applications.Order.ProcessCommand(TryCast(DataGrid1.SelectedItem, OrderList), OrderCommand.EnumOrderCommands.Modify, Data.DataContainers.DataPoolManager.EnumServicesSubTypes.OrderList)
    End Sub

    ''' <summary>
    ''' Handles gm.BeforeAddBindedColumns: position templates are attached only in AccountView, and
    ''' C is passed ByRef so the shared helper can set it.
    ''' </summary>
    Private Sub Attach_AccountPosition_Templates(A As DataGrid, B As GridManagerColumnBindArgument, ByRef C As Boolean) Handles gm.BeforeAddBindedColumns
        If _DisplayMode = EnumDisplayMode.AccountView Then GridManager.Attach_AccountPosition_Templates(A, B, C)
    End Sub

    Public ReadOnly Property WindowSetup As WindowsSetup Implements IWindowsSetup.WindowSetup
        Get
            ' A new setup is built on each read, so after LoadLayout the title follows the loaded
            ' mode.
            Return New WindowsSetup With {.Width = 500, .Height = 300, .MinHeight = 100, .MinWidth = 200, .CanResize = True, .SavesToLayout = True,
                                          .Title = If(_DisplayMode = EnumDisplayMode.OrderView, "Orders View", "Account View")}
        End Get
    End Property

    Public Sub LoadLayout(e As XElement) Implements ILayout.LoadLayout
        ' The mode is stored as an integer and keeps the current mode when the attribute is
        ' missing; the columns are rebuilt for it before the account is restored and shown.
        _DisplayMode = SuperSubBaseAbstract.LoadAttributeShared(e, "DisplayMode", CInt(_DisplayMode))
        ApplyColumns()
        AccountSelector1.LoadLayout(e)
        ShowAccount()
    End Sub

    Public Sub SaveLayout(e As XElement) Implements ILayout.SaveLayout
        ' Written as an integer, the form LoadLayout reads back.
        SuperSubBaseAbstract.SaveAttributeShared(e, "DisplayMode", CInt(_DisplayMode))
        AccountSelector1.SaveLayout(e)
    End Sub

    ''' <summary>
    ''' Unbinds the grid and disposes the selector; the reference is cleared after it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If isDisposing Then Return
        isDisposing = True
        DataGrid1.ItemsSource = Nothing
        AccountSelector1.Dispose()
        AccountSelector1 = Nothing
    End Sub
End Class
