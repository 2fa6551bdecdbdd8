Imports garleDor.Abstracts
Imports garleDor.Interfaces

''' <summary>
''' Tool host of UIApplication.EnumTools.Order_Entry: the basic order form with account, routing
''' and Place Order. UIApplication.ShowOrderEntry opens it on OrderApplication.OnModifyOrder and
''' MarketToolsWorkspace hands it the order ("Order" option) through IModifyOrder: the form then
''' starts from that order, and the button places it again as a modification of it.
''' </summary>
Partial Public NotInheritable Class gsTT_Order_Entry
    Inherits UserControl
    Implements IModifyOrder, IPreviewOrder, IWindowsSetup, ISubscribe, IDisposable

    Public Property ItemGUID As String = Guid.NewGuid.ToString Implements ISubscribe.ItemGUID

    Private WithEvents AccountSelector1 As AccountSelector
    ''' <summary>
    ''' This field is set only by ModifyOrder. When it is not Nothing, btnPlaceOrder_Click marks the
    ''' order as a modification and leaves its accounts alone.
    ''' </summary>
    Private _ModifiedOrder As Order
    Private isDisposing As Boolean

    Public Sub New()
        InitializeComponent()
        AccountSelector1 = New AccountSelector(True, True)
        With AccountSelector1
            .SelectFirstAccountOnLoad = False
            .VerticalAlignment = VerticalAlignment.Center
            .LoadAccountsList()
        End With
        PanelButtons.Children.Insert(0, AccountSelector1)
        If MasterHolder.GetMaster.PrimaryProvider.SupportsOrderRouting Then Order_Entry_Basic_Form.LoadRouting(Routing)
        Routing.Visibility = UIHelper.ToVisibilityCollasped(MasterHolder.GetMaster.PrimaryProvider.SupportsOrderRouting)
    End Sub

    ''' <summary>The order keeps its account; the form, routing and button show the order to change.</summary>
    Public Sub ModifyOrder(ByVal c As Order) Implements IModifyOrder.ModifyOrder
        ' A Nothing argument leaves the host in new-order mode, with the button still reading
        ' Place Order.
        If c Is Nothing Then Exit Sub
        _ModifiedOrder = c
        Order_Entry_Basic_Form1.ModifyOrder(c)
        ' The selector shows the order's account and is then disabled, so the account cannot
        ' change. The click handler skips LoadAccounts for a modified order anyway.
        AccountSelector1.SelectByNearestAccountID(c.accountID)
        AccountSelector1.IsEnabled = False
        ' Routing has items only when the constructor loaded them, which happens when the provider
        ' supports routing. Otherwise the order's routing is not shown.
        If Routing.Items.Count > 0 Then Order_Entry_Basic_Form.SetRoutingID(Routing, c.routingDestination)
        btnPlaceOrder.Content = "Modify Order"
    End Sub

    Private Sub btnPlaceOrder_Click(sender As Object, e As RoutedEventArgs) Handles btnPlaceOrder.Click
        ' This uses the form's own Order object, which ModifyOrder has already loaded from the
        ' order being changed.
        Dim oOrder As Order = Order_Entry_Basic_Form1.Order
        oOrder.OrderOrigin = OrderBaseSupersub.EnumOrderOrigin.UI
        With oOrder
            If Routing.SelectedItem IsNot Nothing Then .routingDestination = Order_Entry_Basic_Form.GetRoutingID(Routing)
            ' For a new order, the account comes from the selector. For a modification, the order
            ' keeps the account it already has, and IsModifedOrder tells the order application
            ' which case this is.
            If _ModifiedOrder Is Nothing Then
                .LoadAccounts(AccountSelector1.GetSelectedAccount)
                .AccountName = AccountSelector1.GetSelectedTitle
            Else
                .IsModifedOrder = True
            End If
        End With
        gsTT_Order_Basic.PlaceOrPreview(Me, oOrder, Preview.IsChecked.GetValueOrDefault)
    End Sub

    Public Sub OnComplete(ByVal e As PreviewOrderArgument) Implements IPreviewOrder.OnComplete
        If e.Continue Then MasterHolder.GetMaster.Applications.Order.PlaceOrder(e.OrderInfo)
    End Sub

    Public ReadOnly Property WindowSetup As WindowsSetup Implements IWindowsSetup.WindowSetup
        Get
            ' SavesToLayout is False and this class does not implement ILayout, so nothing about
            ' this window is kept in a layout.
            Return New WindowsSetup With {.Width = 400, .Height = 400, .MinHeight = 150, .MinWidth = 150, .CanResize = True, .SavesToLayout = False, .Title = "Order Entry"}
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        If isDisposing Then Return
        isDisposing = True
        Order_Entry_Basic_Form1.Dispose()
        AccountSelector1.Dispose()
        AccountSelector1 = Nothing
        ' The order reference is cleared so a disposed host no longer holds the order it was
        ' changing.
        _ModifiedOrder = Nothing
    End Sub
End Class
