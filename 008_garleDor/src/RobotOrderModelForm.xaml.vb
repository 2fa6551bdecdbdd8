' A WPF user control that edits the order a robot will place. It hosts a price tower that holds an
' account selector and, when the primary provider supports routing, a routing combo box.
' SetDataContext fills these controls from a robot's saved layout, account and routing, and
' attaches the robot only at the end. Changes from the account selector, the routing box, the
' tower or the robot all pass through RaiseOnFormChange, which writes the built order and the
' layout XML back into the robot. The Order property rebuilds the order from the controls on every
' read.
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Media.Effects
Imports System.Xml.Linq
Imports garleDor.Abstracts
Imports garleDor.Interfaces

Imports garleDor.Security

Public NotInheritable Class RobotOrderModelForm : Inherits UserControl : Implements IDisposable : Implements ILayout

    ''' <summary>
    ''' Relays the price tower's quote change unchanged.
    ''' </summary>
    Public Event OnQuoteChange(q As Quote)

#Region " Attributes "

    ''' <summary>
    ''' Set to Nothing while SetDataContext fills the controls, so that change events raised during
    ''' loading are not written back into the robot.
    ''' </summary>
    Private WithEvents _Robot As RobotBase
    Private WithEvents AccountSelector1 As AccountSelector
    Private WithEvents Routing As ComboBox = New ComboBox
    Private WithEvents Order_Entry_Basic_Form1 As Order_Price_Tower = New Order_Price_Tower
    ''' <summary>
    ''' True only while Initialize runs; RaiseOnFormChange exits while it is set.
    ''' </summary>
    Private Loading As Boolean = False

#End Region ' Attributes

#Region " Constructors "

    Public Sub New()

        InitializeComponent()

        ' Stays empty until SetDataContext supplies a robot.
        DataContext = Nothing

        Initialize()

    End Sub

#End Region ' Constructors

#Region " Initialization "

    Private Sub Initialize()

        Loading = True

        AccountSelector1 = New AccountSelector(A.MasterHolder.GetMaster.Applications.LIC.IsAtLeastRobot, False)

        ' Fills Routing with items whose Tag holds a routing destination, which the Order getter
        ' reads back.
        Order_Entry_Basic_Form.LoadRouting(Me.Routing)
        Me.Routing.Width = 80
        Me.Routing.HorizontalAlignment = Windows.HorizontalAlignment.Left

        Order_Entry_Basic_Form1.AddAccountSelector(AccountSelector1)

        ' The routing box is placed in the tower only when the provider supports routing, but
        ' Order and SaveLayout still read its selection.
        If UIHelper.ToVisibilityCollasped(A.MasterHolder.GetMaster.PrimaryProvider.SupportsOrderRouting) = Windows.Visibility.Visible Then
            Order_Entry_Basic_Form1.AddRouting(Me.Routing)
        End If

        Order_Entry_Basic_Form1.PriceDisplayMode = PriceTowerControl.EnumPriceDisplayMode.RobotOrderModel

        ' Fixed starting height; the minimums let it shrink to 500 by 300, and its width follows
        ' LayoutRoot through SizeChanged.
        Order_Entry_Basic_Form1.Height = 550
        StackPanelOrderForm.Children.Add(Order_Entry_Basic_Form1)

        Order_Entry_Basic_Form1.MinHeight = 500
        Order_Entry_Basic_Form1.MinWidth = 300

        Loading = False

    End Sub

#End Region ' Initialization

#Region " Properties "

    ''' <summary>
    ''' Starts from the tower's order and overlays routing, the selected account, the origin and the
    ''' owning robot's GUID; a robot that needs permission also gets a timestamp, a timeout and an
    ''' alert title.
    ''' </summary>
    Friend ReadOnly Property Order As Order

        Get

            Dim tmpOrder As Order = Order_Entry_Basic_Form1.Order
            With tmpOrder
                ' Requires a selected ComboBoxItem in Routing, because .Tag is read from the cast
                ' result.
                .routingDestination = CType(DirectCast(Me.Routing.SelectedItem, System.Windows.Controls.ComboBoxItem).Tag, OrderBase.EnumRoutingDestination)
                .LoadAccounts(AccountSelector1.GetSelectedAccount())
                .accountID = AccountSelector1.GetSelectedAccount.accountID
                .BrokerID = AccountSelector1.GetSelectedAccount.BrokerID
                .AccountName = AccountSelector1.GetSelectedTitle()
                .OrderOrigin = OrderBaseSupersub.EnumOrderOrigin.RobotOrderModel

                ' Set the owner robot
                .RobotGUID = DirectCast(Me._Robot, Robot).ItemGUID
            End With

            If TypeOf Me._Robot Is Robot Then
                tmpOrder.PermissionRequestType = DirectCast(Me._Robot, Robot).SettingsLocal.Permission_Required

                ' The permission fields are filled only when the robot's setting is not NoneSet.
                If tmpOrder.PermissionRequestType <> PermissionRequest.EnumRequestType.NoneSet Then

                    ' Time stamp the order so in isn't executed out of our intended window of time.
                    tmpOrder.TimeStamp()
                    tmpOrder.Permission_Pending_TimeOut_In_Minutes = DirectCast(Me._Robot, Robot).SettingsLocal.Permission_Pending_TimeOut_In_Minutes

                    ' The action shown comes from the first entering child order, otherwise the
                    ' first child, otherwise the parent itself; for a bracket whose exit leg comes
                    ' before its entry, the entry's action is used.
                    Dim orderAction As OrderBase.enumOrderAction = tmpOrder.orderAction
                    If tmpOrder.ContainsEntryOrder() Then
                        orderAction = tmpOrder.Orders.First(Function(c As Order) c.IsEnteringTrade()).orderAction
                    Else
                        If A.SafeEnumerableExtensions.Any(tmpOrder.Orders) Then orderAction = tmpOrder.Orders.First().orderAction
                    End If

                    ' A missing broker ID is looked up as provider 0.
                    If tmpOrder.BrokerID = Nothing Then
                        tmpOrder.BrokerID = 0
                    End If

                    Dim brokerDescription As String = A.MasterHolder.GetMaster.Applications.Providers.GetByGUID(tmpOrder.BrokerID).AddinInfo.Title
                    tmpOrder.PermissionState = PermissionRequest.EnumPermissionState.Open
                    ' The title reads as lines: "Place Robot Order : title", then "broker acct :
                    ' id", then "action  symbol  quantity", then the date and time; an option
                    ' quantity of 2 shows as "2 Lots".
                    tmpOrder.AlertTitle = String.Format("Place Robot Order : {0}  {4} {1}  {2}  {3} {5} ", DirectCast(Me._Robot, Robot).Title, vbCrLf & orderAction.ToString(), tmpOrder.Quote.symbol, tmpOrder.orderedQuantity & If(tmpOrder.Quote.IsOption(), " Lots", " Shares"), vbCrLf & brokerDescription & " acct : " & tmpOrder.accountID, vbCrLf & Now.ToShortDateString & " " & Now.ToShortTimeString)

                End If

            End If

            Return tmpOrder

        End Get

    End Property

#End Region ' Properties

#Region " Methods "

    ''' <summary>
    ''' The order of steps matters: detach the robot, reset and load the layout, select the account
    ''' and routing, then reattach.
    ''' </summary>
    Friend Sub SetDataContext(ByVal g As RobotBase)

        _Robot = Nothing

        ' Resets the tower before the robot's saved layout is applied over it.
        Order_Entry_Basic_Form1.NewForm()
        ' The robot's order as the form last showed it.
        If g.IsRobot AndAlso DirectCast(g, Robot).OrderModelLayout <> Nothing Then LoadLayout(XElement.Parse(DirectCast(g, Robot).OrderModelLayout))

        DataContext = g

        AccountSelector1.ShowGroupAccounts = True

        ' The account is matched to the robot's stored order, and the routing set from that order
        ' overrides the RoutingID loaded from the layout.
        AccountSelector1.LoadAccountsList()
        If g.IsRobot Then
            AccountSelector1.SelectByNearestAccountID((DirectCast(g, Robot).Order.accountID))
            UIHelper.SetComboIndex(Routing, DirectCast(g, Robot).Order.routingDestination)
        End If

        ' Reattached last, so only later changes write back into the robot.
        _Robot = CType(DataContext, RobotBase)

    End Sub

#End Region ' Methods

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Sub Dispose(ByVal disposing As Boolean)

        ' Cleanup runs once; the tower is disposed even when disposing is False.
        If Not Me.disposedValue Then
            If disposing Then
                _Robot = Nothing
                Me.DataContext = Nothing
            End If

            Me.Order_Entry_Basic_Form1.Dispose()
        End If
        Me.disposedValue = True

    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region " Events "

#Region " Raise Form Change Event "

    Friend Event OnFormChange()

    Private Sub RaiseOnFormChange()

        ' Suppresses events while the controls are being built.
        If Loading Then Exit Sub

        RaiseEvent OnFormChange()

        ' The order is copied into the robot through Save and Load, the layout is stored as the
        ' XML string that SetDataContext parses later, and the robot is then notified of the
        ' change.
        If _Robot IsNot Nothing AndAlso _Robot.IsRobot Then
            DirectCast(_Robot, Robot).Order.Load(Order.Save())
            DirectCast(_Robot, Robot).OrderModelLayout = SaveLayout().ToString
            _Robot.NotifyObjectStateChanged()
        End If

    End Sub

#End Region ' Raise Form Change Event    

#Region " AccountSelector "

    Private Sub AccountSelector1_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles AccountSelector1.SelectionChanged

        RaiseOnFormChange()

    End Sub

#End Region ' AccountSelector

#Region " Routing "

    Private Sub Routing_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles Routing.SelectionChanged

        RaiseOnFormChange()

    End Sub

#End Region ' Routing

#End Region ' Events

    ''' <summary>
    ''' Keeps the tower as wide as LayoutRoot.
    ''' </summary>
    Private Sub RobotOrderModelForm_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged

        ' resize the price tower to the selected size
        Order_Entry_Basic_Form1.Width = Me.LayoutRoot.ActualWidth

    End Sub

    Public Sub LoadLayout(ByVal e As XElement) Implements ILayout.LoadLayout

        ' A null element becomes a fresh one, so RoutingID falls back to "1".
        If e Is Nothing Then e = SuperSubBaseAbstract.CreateNewXElement(Me)

        Me.AccountSelector1.LoadLayout(e)

        ' Load Routing
        Order_Entry_Basic_Form.SetRoutingID(Me.Routing, CType(SuperSubBaseAbstract.LoadAttributeShared(e, "RoutingID", CStr(1)), OrderBase.EnumRoutingDestination))

        Order_Entry_Basic_Form1.LoadLayout(e)

    End Sub

    ''' <summary>
    ''' Wraps SaveLayout(e) in a new element named for this control.
    ''' </summary>
    Friend Function SaveLayout() As XElement

        Dim e As XElement = SuperSubBaseAbstract.CreateNewXElement(Me)
        SaveLayout(e)
        Return e

    End Function

    ''' <summary>
    ''' Mirrors LoadLayout: the account selector, then RoutingID stored as integer text, then the
    ''' tower.
    ''' </summary>
    Public Sub SaveLayout(ByVal e As XElement) Implements ILayout.SaveLayout

        ' Account Selector 
        Me.AccountSelector1.SaveLayout(e)

        ' Save Routing
        SuperSubBaseAbstract.SaveAttributeShared(e, "RoutingID", CStr(CInt(Order_Entry_Basic_Form.GetRoutingID(Me.Routing))))

        Order_Entry_Basic_Form1.SaveLayout(e)

    End Sub

    Private Sub Order_Entry_Basic_Form1_OnFormChanged() Handles Order_Entry_Basic_Form1.OnFormChanged
        RaiseOnFormChange()
    End Sub

    Private Sub Order_Entry_Basic_Form1_OnQuoteChanged(ByVal q As Quote) Handles Order_Entry_Basic_Form1.OnQuoteChanged
        RaiseEvent OnQuoteChange(q)
    End Sub

    Public Sub NotifyDataformChanged()
        RaiseOnFormChange()
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through Dispatcher.Invoke, which waits until the write-back finishes,
    ''' so the robot holds the form's current order before it goes online.
    ''' </summary>
    Private Sub _Robot_OnCharacteristicChanged() Handles _Robot.OnBeforePlacedOnline
        Me.Dispatcher.Invoke(Sub() RaiseOnFormChange())
    End Sub

End Class
