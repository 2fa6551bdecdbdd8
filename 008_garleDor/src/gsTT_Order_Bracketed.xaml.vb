Imports garleDor.Abstracts
Imports garleDor.Interfaces

''' <summary>
''' Tool host of the bracketed order (UIApplication.EnumTools.Order_Bracketed): the price tower
''' form Order_Price_Tower (OrderFormSelector's Bracketed form), with the account and routing
''' handed into the form's own panels, and Place Order / Preview below it.
''' </summary>
Partial Public NotInheritable Class gsTT_Order_Bracketed
    Inherits UserControl
    Implements IPreviewOrder, ILayout, IWindowsSetup, ISubscribe, IDisposable

    Public Property ItemGUID As String = Guid.NewGuid.ToString Implements ISubscribe.ItemGUID

    Private WithEvents AccountSelector1 As AccountSelector
    ''' <summary>
    ''' This combo box is created in code and never placed in this control's own panel. When routing
    ''' is unsupported it is never filled or handed on, so its SelectedItem stays Nothing at Place
    ''' Order.
    ''' </summary>
    Private ReadOnly Routing As New ComboBox With {.MinWidth = 80}
    Private isDisposing As Boolean

    Public Sub New()
        InitializeComponent()
        AccountSelector1 = New AccountSelector(True, True)
        With AccountSelector1
            .SelectFirstAccountOnLoad = False
            .LoadAccountsList()
        End With
        ' The selector goes into the tower form's own panel through AddAccountSelector, not into a
        ' panel of this host.
        Order_Price_Tower1.AddAccountSelector(AccountSelector1)
        If MasterHolder.GetMaster.PrimaryProvider.SupportsOrderRouting Then
            ' LoadRouting and AddRouting both run only when the provider supports routing.
            ' LoadRouting fills the combo box first, and AddRouting then hands it to the tower
            ' form.
            Order_Entry_Basic_Form.LoadRouting(Routing)
            Order_Price_Tower1.AddRouting(Routing)
        End If
    End Sub

    Private Sub btnPlaceOrder_Click(sender As Object, e As RoutedEventArgs) Handles btnPlaceOrder.Click
        ' Unlike gsTT_Order_Basic, this uses the object that Order_Price_Tower1.Order returns,
        ' with no Save/Load round-trip.
        Dim oOrder As Order = Order_Price_Tower1.Order
        Dim Account = AccountSelector1.GetSelectedAccount
        With oOrder
            .OrderOrigin = OrderBaseSupersub.EnumOrderOrigin.UI
            ' A selected route overrides the order's routingDestination. With no selection, the
            ' tower's own value stays.
            If Routing.SelectedItem IsNot Nothing Then .routingDestination = Order_Entry_Basic_Form.GetRoutingID(Routing)
            .LoadAccounts(Account)
            .AccountName = AccountSelector1.GetSelectedTitle
        End With
        ' This goes through the same shared validate-then-place-or-preview path as the basic host.
        ' OnComplete below finishes a preview.
        gsTT_Order_Basic.PlaceOrPreview(Me, oOrder, Preview.IsChecked.GetValueOrDefault)
    End Sub

    Public Sub OnComplete(ByVal e As PreviewOrderArgument) Implements IPreviewOrder.OnComplete
        If e.Continue Then MasterHolder.GetMaster.Applications.Order.PlaceOrder(e.OrderInfo)
    End Sub

    Public ReadOnly Property WindowSetup As WindowsSetup Implements IWindowsSetup.WindowSetup
        Get
            Return New WindowsSetup With {.Width = 700, .Height = 600, .MinWidth = 400, .MinHeight = 300, .CanResize = True, .SavesToLayout = True, .Title = "Bracketed Order"}
        End Get
    End Property

    Public Sub LoadLayout(e As XElement) Implements ILayout.LoadLayout
        Order_Price_Tower1.LoadLayout(e)
        AccountSelector1.LoadLayout(e)
        Preview.IsChecked = SuperSubBaseAbstract.LoadAttributeShared(e, "Preview", False)
    End Sub

    Public Sub SaveLayout(e As XElement) Implements ILayout.SaveLayout
        Order_Price_Tower1.SaveLayout(e)
        AccountSelector1.SaveLayout(e)
        SuperSubBaseAbstract.SaveAttributeShared(e, "Preview", Preview.IsChecked.Value)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If isDisposing Then Return
        ' This guard makes a second Dispose return without touching the tower form or the already
        ' released selector.
        isDisposing = True
        Order_Price_Tower1.Dispose()
        AccountSelector1.Dispose()
        AccountSelector1 = Nothing
    End Sub
End Class
