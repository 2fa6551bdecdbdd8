' A window control for entering packaged orders. It builds an order from the advanced options
' form, the selected account and the routing choice, then validates it. A valid order is either
' placed at once or sent to a preview dialog, whose OnComplete callback finishes placement. The
' checkbox states and the child controls' layouts are saved to and restored from an XElement
' template. SymbolLinkHeader1 passes account selections both ways between this window and linked
' windows.
Option Explicit On
Option Strict On
Option Infer Off

Imports garleDor.Abstracts
Imports garleDor.Interfaces
Imports System.ComponentModel
Imports garleDor.Tools
Imports System.Xml.Linq

Public NotInheritable Class gsTT_Order_Packaged
    Implements IDisposable
    Implements IPreviewOrder
    Implements ILayout
    Implements ISubscribe
    Implements IWindowsSetup

    ''' <summary>
    ''' _initializeLayout must run after InitializeComponent because it inserts into ControlsStack
    ''' and PanelButtons, which the designer creates.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer. 
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call. 

        ' Perform the Initial Layout of the Control 
        _initializeLayout()
    End Sub

    ' Public
    Public Property ItemGUID As String Implements ISubscribe.ItemGUID

    ' Private
    Private WithEvents AccountSelector1 As AccountSelector ', gets the selected Broker Account from layout
    ''' <summary>
    ''' Created when the field is initialized, so it already exists when _initializeLayout inserts
    ''' it.
    ''' </summary>
    Private WithEvents SymbolLinkHeader1 As New SymbolLinkHeader
    ''' <summary>
    ''' Guards Dispose(Boolean) so the child controls are disposed only once.
    ''' </summary>
    Private _isDisposed As Boolean
    Private Sub _initializeLayout() 'Set the initial layout of the control
        ' Each instance gets a fresh GUID, so two open tickets never share an ItemGUID.
        ItemGUID = Guid.NewGuid.ToString
        AccountSelector1 = New AccountSelector(True, True) 'create the account selector
        ' Index 0 puts the link header above the designer-placed children of ControlsStack.
        ControlsStack.Children.Insert(0, SymbolLinkHeader1)
        SymbolLinkHeader1.SymbolGroup.Visibility = Windows.Visibility.Collapsed
        SymbolLinkHeader1.ConfigureVisibility = Windows.Visibility.Collapsed
        With AccountSelector1
            .ShowGroupAccounts = True
            ' No account is chosen automatically; one comes from the user, a saved layout or an
            ' incoming account link.
            .SelectFirstAccountOnLoad = False
            .VerticalAlignment = VerticalAlignment.Center
            .LoadAccountsList()
        End With
        PanelButtons.Children.Insert(0, AccountSelector1)

        ' Routing choices are loaded only when the primary provider supports order routing, and
        ' the Routing control is collapsed otherwise.
        If MasterHolder.GetMaster.PrimaryProvider.SupportsOrderRouting Then _loadRouting()
        Routing.Visibility = UIHelper.ToVisibilityCollasped(MasterHolder.GetMaster.PrimaryProvider.SupportsOrderRouting)

        ' Hidden rather than Collapsed, so the button keeps its space in the panel.
        btnCancelClose.Visibility = Visibility.Hidden
    End Sub

    Private Sub SymbolLinkHeader1_OnLinkNotification(s As Object, l As LinkDataRouter) Handles SymbolLinkHeader1.OnLinkNotificationDestination
    End Sub

    Private Sub _linkChange(s As Quote) Handles SymbolLinkHeader1.OnSymbolChange
    End Sub


    Private Sub btnPlaceOrder_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnPlaceOrder.Click
        _PlaceOrder()
    End Sub

    Friend Function GetRoutingID() As garleDor.Abstracts.OrderBase.EnumRoutingDestination
        Return Order_Entry_Basic_Form.GetRoutingID(Routing)
    End Function

    Friend Sub SetRoutingID(e As OrderBase.EnumRoutingDestination)
        Order_Entry_Basic_Form.SetRoutingID(Routing, e)
    End Sub

#Region "Order Placement"
    ''' <summary>
    ''' Builds an order and validates it, then places it, previews it, or reports the first error.
    ''' </summary>
    Private Sub _PlaceOrder()
        Dim i As New garleDor.Abstracts.Order With {.OrderOrigin = OrderBaseSupersub.EnumOrderOrigin.OrderTicket}
        i.Load(Advanced_Options_Order_Form1.Order.Save)

        With i
            .routingDestination = GetRoutingID()
            .LoadAccounts(AccountSelector1.GetSelectedAccount)
            .AccountName = AccountSelector1.GetSelectedTitle()
        End With

        'symbol sync
        i.SyncIDInfo()
        i.SyncTerms()
        i.SyncRouting()

        If i.IsValid Then
            ' A No answer abandons the order before preview or placement.
            If (SymbolWarning.IsChecked And i.symbol <> Nothing) Then
                If MessagePlusBox.Show("Warning! The order contains sub order(s). The sub orders' symbol will be overriden using the symbol '" & i.symbol & "'. Continue?", "Warning!!!", MessageBoxButton.YesNo) = MessageBoxResult.No Then Exit Sub
            End If
            If Preview.IsChecked Then
                ' Passes Me as the IPreviewOrder, so the dialog's result comes back through
                ' OnComplete.
                MasterHolder.GetMainUI.ShowPreviewOrderDialog(Me, i)
            Else
                _PlaceOrderFinalStep(i)
            End If
        Else
            ' Only the first validation error is shown, even when several exist.
            MessagePlusBox.Show(i.Errors.Item(0).Problem, "Order Issue", MessageBoxButton.OK)
        End If

    End Sub

    ''' <summary>
    ''' Shared by direct placement and the preview callback. When Prepare is checked, the order
    ''' status is set to Prepare before the order goes to the order application.
    ''' </summary>
    Private Sub _PlaceOrderFinalStep(i As Order)
        If Prepare.IsChecked Then i.orderStatus = Order.EnumOrderStatus.Prepare
        MasterHolder.GetMaster.Applications.Order.PlaceOrder(i)
    End Sub

#End Region

    Public ReadOnly Property WindowSetup As WindowsSetup Implements IWindowsSetup.WindowSetup
        Get
            ' Each read returns a new WindowsSetup, so callers can change it without affecting
            ' later reads.
            Return New WindowsSetup With {.Width = 500, .Height = 500, .MinHeight = 150, .MinWidth = 150, .CanResize = True, .SavesToLayout = True, .Title = "Packaged Orders Entry"}
        End Get
    End Property

#Region "Layout"

    ''' <summary>
    ''' The values passed for the checkboxes are False, False and True, as strings. They are read
    ''' with CBool, matching the CStr form that SaveLayout2 writes.
    ''' </summary>
    Private Sub InitLayout(template As XElement)
        'Load Layout
        Advanced_Options_Order_Form1.LoadLayout(template)
        AccountSelector1.LoadLayout(template) 'Account
        SymbolLinkHeader1.LoadLayout(template)
        Preview.IsChecked = CBool(SuperSubBaseAbstract.LoadAttributeShared(template, "Preview", CStr(False)))
        Prepare.IsChecked = CBool(SuperSubBaseAbstract.LoadAttributeShared(template, "Prepare", CStr(False)))
        SymbolWarning.IsChecked = CBool(SuperSubBaseAbstract.LoadAttributeShared(template, "SymbolWarning", CStr(True)))

        _loadBasicFormLayout(template)
    End Sub

    Public Sub LoadLayout(e As XElement) Implements ILayout.LoadLayout
        InitLayout(e)
    End Sub

    Public Sub SaveLayout(e As XElement) Implements ILayout.SaveLayout
        SaveLayout2(e)
    End Sub

    Private Sub SaveLayout2(template As XElement)
        'Save Layout
        AccountSelector1.SaveLayout(template) '' Account
        Advanced_Options_Order_Form1.SaveLayout(template)
        SymbolLinkHeader1.SaveLayout(template)
        SuperSubBaseAbstract.SaveAttributeShared(template, "Preview", CStr(Preview.IsChecked))
        SuperSubBaseAbstract.SaveAttributeShared(template, "Prepare", CStr(Prepare.IsChecked))
        SuperSubBaseAbstract.SaveAttributeShared(template, "SymbolWarning", CStr(SymbolWarning.IsChecked))
        _saveBasicFormLayout(template)
    End Sub

    ''' <summary>
    ''' The Try block discards any exception from the form's layout load, so a bad template section
    ''' does not break loading.
    ''' </summary>
    Private Sub _loadBasicFormLayout(template As XElement)
        Try
            'Load Basic Layout
            Advanced_Options_Order_Form1.LoadLayout(template)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Exceptions during the save are discarded, so the checkbox attributes already written stay in
    ''' the template.
    ''' </summary>
    Private Sub _saveBasicFormLayout(template As XElement)
        Try
            'Save Basic Layout
            Advanced_Options_Order_Form1.SaveLayout(template)
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Dispose"
    ''' <summary>
    ''' Child controls are disposed only when called from Dispose(); the flag is set in either case.
    ''' </summary>
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not _isDisposed Then
            If disposing Then
                Advanced_Options_Order_Form1.Dispose()
                AccountSelector1.Dispose() ' the selector must be disposed because it updates itself. 
                SymbolLinkHeader1.Dispose()
                ' Clearing the references keeps this control from reaching disposed children
                ' afterwards.
                AccountSelector1 = Nothing
                SymbolLinkHeader1 = Nothing
            End If
            _isDisposed = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Disposal is already done, so the runtime need not run a finalizer for this object.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Route"


    Private Sub _loadRouting()
        Order_Entry_Basic_Form.LoadRouting(Routing)
    End Sub

#End Region

    Private Sub AccountSelector1_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles AccountSelector1.SelectionChanged
        ' Sends the newly selected account to linked windows through the header.
        SymbolLinkHeader1.SendLink(AccountSelector1.GetSelectedAccount())
    End Sub
    Private Sub SymbolLinkHeader1_OnLinkNotificationDestination(sender As Object, l As LinkDataRouter) Handles SymbolLinkHeader1.OnLinkNotificationDestination
        ' Only Account links are handled; their Data is cast to AccountBase, and the selector is
        ' matched by RowID.
        If l.LinkType = LinkDataRouter.EnumLinkType.Account Then
            AccountSelector1.SelectByRowID(CType(l.Data, AccountBase).RowID)
        End If
    End Sub


    Public Sub OnComplete(e As PreviewOrderArgument) Implements IPreviewOrder.OnComplete
        ' If the preview was not continued, the order is dropped without being placed.
        If e.Continue Then
            _PlaceOrderFinalStep(e.OrderInfo)
        End If
    End Sub

End Class
