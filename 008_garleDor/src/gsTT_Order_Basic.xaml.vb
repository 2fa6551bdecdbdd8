Imports garleDor.Abstracts
Imports garleDor.Interfaces

''' <summary>
''' Tool host of the basic order entry (Order_Entry_Basic_Form): account, routing and Place Order
''' around the form, as gsTT_Order_Options does for the options form.
''' </summary>
Partial Public NotInheritable Class gsTT_Order_Basic
    Inherits UserControl
    Implements IPreviewOrder, ILayout, IWindowsSetup, ISubscribe, IDisposable

    Public Property ItemGUID As String Implements ISubscribe.ItemGUID

    ''' <summary>
    ''' Each host instance gets its own new GUID here in the constructor.
    ''' </summary>
    Private WithEvents AccountSelector1 As AccountSelector
    ''' <summary>
    ''' Set on the first Dispose call so that any later call returns at once, instead of disposing
    ''' the form and the account selector a second time.
    ''' </summary>
    Private isDisposing As Boolean

    Public Sub New()
        InitializeComponent()
        ItemGUID = Guid.NewGuid.ToString
        ' The account selector is built in code rather than in XAML. Inserting it at index 0 makes
        ' it the first child of PanelButtons.
        AccountSelector1 = New AccountSelector(True, True)
        With AccountSelector1
            .SelectFirstAccountOnLoad = False
            .VerticalAlignment = VerticalAlignment.Center
            .LoadAccountsList()
        End With
        PanelButtons.Children.Insert(0, AccountSelector1)
        ' Routing is filled only when the primary provider supports order routing. Otherwise it
        ' stays empty and collapsed, so its SelectedItem stays Nothing and btnPlaceOrder_Click
        ' leaves routingDestination as the order already has it.
        If MasterHolder.GetMaster.PrimaryProvider.SupportsOrderRouting Then Order_Entry_Basic_Form.LoadRouting(Routing)
        Routing.Visibility = UIHelper.ToVisibilityCollasped(MasterHolder.GetMaster.PrimaryProvider.SupportsOrderRouting)
    End Sub

    Private Sub btnPlaceOrder_Click(sender As Object, e As RoutedEventArgs) Handles btnPlaceOrder.Click
        ' A new Order is filled from what the form's order saves. The origin, routing and account
        ' name below are set on this new object, not on the form's own Order.
        Dim oOrder As New Order
        oOrder.OrderOrigin = OrderBaseSupersub.EnumOrderOrigin.UI
        oOrder.Load(Order_Entry_Basic_Form1.Order.Save)
        With oOrder
            If Routing.SelectedItem IsNot Nothing Then .routingDestination = Order_Entry_Basic_Form.GetRoutingID(Routing)
            .LoadAccounts(AccountSelector1.GetSelectedAccount)
            .AccountName = AccountSelector1.GetSelectedTitle
        End With
        ' IsChecked is a nullable Boolean: GetValueOrDefault treats Nothing as False, which places
        ' the order without a preview.
        PlaceOrPreview(Me, oOrder, Preview.IsChecked.GetValueOrDefault)
    End Sub

    ''' <summary>
    ''' The order hosts' last step: sync the order's IDs, terms and routing, then, if it is valid,
    ''' show the preview (placed later through the host's IPreviewOrder.OnComplete) or place it;
    ''' else show its first problem.
    ''' </summary>
    Friend Shared Sub PlaceOrPreview(host As IPreviewOrder, oOrder As Order, preview As Boolean)
        ' The three Syncs run before IsValid, so validation sees the synced IDs, terms and
        ' routing.
        oOrder.SyncIDInfo()
        oOrder.SyncTerms()
        oOrder.SyncRouting()
        If oOrder.IsValid Then
            If preview Then
                ' The host passed in is the one whose OnComplete the dialog later calls, so each
                ' order host places its own previewed orders.
                MasterHolder.GetMainUI.ShowPreviewOrderDialog(host, oOrder)
            Else
                MasterHolder.GetMaster.Applications.Order.PlaceOrder(oOrder)
            End If
        Else
            ' An order that fails IsValid is expected to carry at least one entry in Errors. Only
            ' the first one is shown.
            MessagePlusBox.Show(oOrder.Errors(0).Problem, "Order Issue", MessageBoxButton.OK)
        End If
    End Sub

    Public Sub OnComplete(ByVal e As PreviewOrderArgument) Implements IPreviewOrder.OnComplete
        ' Nothing is placed unless Continue is set. The order placed is the one in e.OrderInfo.
        If e.Continue Then MasterHolder.GetMaster.Applications.Order.PlaceOrder(e.OrderInfo)
    End Sub

    Public ReadOnly Property WindowSetup As WindowsSetup Implements IWindowsSetup.WindowSetup
        Get
            Return New WindowsSetup With {.Width = 400, .Height = 400, .MinHeight = 150, .MinWidth = 150, .CanResize = True, .SavesToLayout = True, .Title = "Order Entry"}
        End Get
    End Property

    Public Sub LoadLayout(e As XElement) Implements ILayout.LoadLayout
        Order_Entry_Basic_Form1.LoadLayout(e)
        AccountSelector1.LoadLayout(e)
        ' When the layout has no "Preview" attribute, the box starts unchecked.
        Preview.IsChecked = SuperSubBaseAbstract.LoadAttributeShared(e, "Preview", False)
    End Sub

    Public Sub SaveLayout(e As XElement) Implements ILayout.SaveLayout
        ' Saves in the same order as LoadLayout reads: the form, the account selector, then the
        ' Preview flag, all into the same element.
        Order_Entry_Basic_Form1.SaveLayout(e)
        AccountSelector1.SaveLayout(e)
        SuperSubBaseAbstract.SaveAttributeShared(e, "Preview", Preview.IsChecked.Value)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If isDisposing Then Return
        isDisposing = True
        Order_Entry_Basic_Form1.Dispose()
        AccountSelector1.Dispose()
        ' The reference is dropped only after the selector has been disposed.
        AccountSelector1 = Nothing
    End Sub
End Class
