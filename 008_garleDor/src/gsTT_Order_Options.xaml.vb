' Provides a WPF control for entering options orders, wrapping an embedded order form with a
' symbol-link header, an account selector and a routing list. On place, the form's order is
' rebuilt into a new Order, given routing and account, synced and validated. A valid order is then
' either shown in a preview dialog, which calls back through IPreviewOrder.OnComplete, or placed
' directly. Layout saving and loading pass the same XElement to every child control and also store
' the Preview and Prepare check boxes.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Xml.Linq
Imports System.Windows.Media.Effects
Imports garleDor.Abstracts
Imports garleDor.Tools
Imports garleDor.Interfaces
Imports garleDor.GUI.WPFGUI
Partial Public NotInheritable Class gsTT_Order_Options : Inherits UserControl : Implements IPreviewOrder
    Implements ILayout
    Implements IWindowsSetup
    Implements IDisposable

    Implements ISubscribe

    Public Property ItemGUID As String Implements ISubscribe.ItemGUID

    Dim WithEvents AccountSelector1 As AccountSelector
    Dim WithEvents SymbolLinkHeader1 As New SymbolLinkHeader
    Dim isDisposing As Boolean
#Region "Initialization"

    Public Sub New()
        InitializeComponent()
        InitControls()
    End Sub
    Private Sub InitControls()
        ' A fresh GUID is made for each instance and assigned before it is copied to the embedded
        ' form, so both carry the same id.
        ItemGUID = Guid.NewGuid.ToString

        Advanced_Options_Order_Form1.ItemGUID = ItemGUID

        AccountSelector1 = New AccountSelector(True, True)
        ' Inserting at index 0 puts the header above the controls already in the stack, and the
        ' selector at 46 likewise goes first in the button panel.
        ControlsStack.Children.Insert(0, SymbolLinkHeader1)
        SymbolLinkHeader1.SymbolGroup.Visibility = Visibility.Collapsed
        SymbolLinkHeader1.ConfigureVisibility = Visibility.Collapsed

        Advanced_Options_Order_Form1.Margin = New Thickness(4)
        With AccountSelector1
            .ShowGroupAccounts = True
            ' The selector does not pick the first account automatically when its list loads.
            .SelectFirstAccountOnLoad = False
            .VerticalAlignment = VerticalAlignment.Center
            .LoadAccountsList()
        End With
        PanelButtons.Children.Insert(0, AccountSelector1)
        ' The routing list is filled, and shown at 51, only when the primary provider supports
        ' order routing.
        If MasterHolder.GetMaster.PrimaryProvider.SupportsOrderRouting Then

            LoadRouting()
        End If
        Routing.Visibility = UIHelper.ToVisibilityCollasped(MasterHolder.GetMaster.PrimaryProvider.SupportsOrderRouting)
        ' Hidden, unlike Collapsed, keeps the button's layout space.
        btnCancelClose.Visibility = Visibility.Hidden

    End Sub
    Private Sub SymbolLinkHeader1_OnLinkNotification(s As Object, l As Tools.LinkDataRouter) Handles SymbolLinkHeader1.OnLinkNotificationDestination
    End Sub
    Private Sub OnQuoteUpdate(Q As Quote) Handles SymbolLinkHeader1.OnSymbolChange

    End Sub
    Private Sub OnLinkNotificationOrder(q As Quote)
        Advanced_Options_Order_Form1.Quote = q
    End Sub
    Private Sub btnPlaceOrder_Click(sender As Object, e As RoutedEventArgs) Handles btnPlaceOrder.Click
        PlaceOrder()
    End Sub
#End Region

    ''' <summary>
    ''' Delegates to a shared helper on Order_Entry_Basic_Form, passing this control's own Routing
    ''' list.
    ''' </summary>
    Friend Function GetRoutingID() As OrderBase.EnumRoutingDestination
        Return Order_Entry_Basic_Form.GetRoutingID(Routing)
    End Function

    Friend Sub SetRoutingID(e As OrderBase.EnumRoutingDestination)
        Order_Entry_Basic_Form.SetRoutingID(Routing, e)
    End Sub

    Private Sub PlaceOrder()
        Dim oOrder As New Order
        oOrder.OrderOrigin = OrderBaseSupersub.EnumOrderOrigin.UI
        ' The new Order is loaded from the form order's saved output rather than using the form's
        ' order object directly.
        oOrder.Load(Advanced_Options_Order_Form1.Order.Save)
        With oOrder
            .routingDestination = GetRoutingID()
            .LoadAccounts(AccountSelector1.GetSelectedAccount)
            .AccountName = AccountSelector1.GetSelectedTitle
        End With
        ' The sync calls run after routing and accounts are set, so they see those values.
        oOrder.SyncIDInfo()
        oOrder.SyncTerms()
        oOrder.SyncRouting()
        If oOrder.IsValid Then
            If Preview.IsChecked Then
                MasterHolder.GetMainUI.ShowPreviewOrderDialog(Me, oOrder)
            Else
                OnComplete(oOrder)
            End If
        Else
            ' Only the first error is shown, which relies on Errors holding at least one entry
            ' when IsValid is false.
            MessagePlusBox.Show(oOrder.Errors(0).Problem, "Order Issue", MessageBoxButton.OK)

        End If
    End Sub

    Private Sub OnComplete(i As Order)
        ' Both the direct and the preview paths end here, so the Prepare box applies to either.
        If Prepare.IsChecked Then
            i.orderStatus = OrderBase.EnumOrderStatus.Prepared
        End If
        MasterHolder.GetMaster.Applications.Order.PlaceOrder(i)
    End Sub
    Public ReadOnly Property WindowSetup As WindowsSetup Implements IWindowsSetup.WindowSetup
        Get

            ' A new WindowsSetup is built on each read.
            Dim i As New WindowsSetup
            With i
                .Width = 500
                .Height = 500
                .MinHeight = 150
                .MinWidth = 150
                .CanResize = True
                .SavesToLayout = True
                .Title = "Options Order Entry"
            End With
            Return i
        End Get

    End Property

    Private Sub Load(i As XElement)
        Advanced_Options_Order_Form1.LoadLayout(i)
        AccountSelector1.LoadLayout(i)
        SymbolLinkHeader1.LoadLayout(i)
        ' The third argument is passed as the fallback value for a missing attribute.
        Preview.IsChecked = SuperSubBaseAbstract.LoadAttributeShared(i, "Preview", False)
        Prepare.IsChecked = SuperSubBaseAbstract.LoadAttributeShared(i, "Prepare", False)
        ' The embedded form's layout is loaded a second time here, with any exception swallowed.
        LoadLayoutSafe(i)
    End Sub

    Public Sub LoadLayout(e As System.Xml.Linq.XElement) Implements ILayout.LoadLayout
        Load(e)
    End Sub

    Public Sub SaveLayout(e As XElement) Implements ILayout.SaveLayout
        Save(e)
    End Sub
    Private Sub Save(i As XElement)
        AccountSelector1.SaveLayout(i)
        Advanced_Options_Order_Form1.SaveLayout(i)
        SymbolLinkHeader1.SaveLayout(i)
        ' IsChecked is a nullable Boolean, so .Value needs both boxes to be checked or unchecked,
        ' not indeterminate.
        SuperSubBaseAbstract.SaveAttributeShared(i, "Preview", Preview.IsChecked.Value)
        SuperSubBaseAbstract.SaveAttributeShared(i, "Prepare", Prepare.IsChecked.Value)
        SaveLayoutSafe(i)
    End Sub

    Private Sub LoadLayoutSafe(i As XElement)
        Try
            Advanced_Options_Order_Form1.LoadLayout(i)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SaveLayoutSafe(i As XElement)
        Try
            Advanced_Options_Order_Form1.SaveLayout(i)
        Catch
        End Try
    End Sub

    Protected Overloads Sub Dispose(disposing As Boolean)
        ' The flag is set after this block whatever the argument, so any later call skips
        ' disposal.
        If Not isDisposing Then
            If (disposing) Then
                Advanced_Options_Order_Form1.Dispose()
                AccountSelector1.Dispose()
                SymbolLinkHeader1.Dispose()
                AccountSelector1 = Nothing
                SymbolLinkHeader1 = Nothing
            End If


        End If
        isDisposing = True
    End Sub
    Public Overloads Sub Dispose() Implements System.IDisposable.Dispose

        Dispose(True)
        ' Tells the runtime that no finalizer call is needed for this instance.
        GC.SuppressFinalize(Me)
    End Sub


#Region "Routing"
    Private Sub LoadRouting()
        Order_Entry_Basic_Form.LoadRouting(Routing)
    End Sub

    Private Sub AccountSelector1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles AccountSelector1.SelectionChanged
        ' Selecting an account sends it as a link through the header to linked windows.
        SymbolLinkHeader1.SendLink(AccountSelector1.GetSelectedAccount)
    End Sub
#End Region

    Private Sub SymbolLinkHeader1_OnLinkNotificationDestination(sender As Object, l As LinkDataRouter) Handles SymbolLinkHeader1.OnLinkNotificationDestination
        If l.LinkType = LinkDataRouter.EnumLinkType.Account Then

            ' An incoming account link selects the matching row by RowID, and the DirectCast
            ' throws if Data is not an AccountBase.
            AccountSelector1.SelectByRowID(DirectCast(l.Data, AccountBase).RowID)
        End If
    End Sub

    Public Sub OnComplete(ByVal e As PreviewOrderArgument) Implements IPreviewOrder.OnComplete
        ' The order is placed only when the preview result has Continue set; otherwise nothing
        ' happens.
        If e.Continue Then

            OnComplete(e.OrderInfo)
        End If
    End Sub
End Class
