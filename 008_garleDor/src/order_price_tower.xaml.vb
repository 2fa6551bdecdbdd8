' A WPF control for composing a bracketed order from entry, stop and target price points on a
' price tower, then turning them into a nested order tree. A quote set through the Quote property
' or the header goes through Load_QuoteChanged. That method fits the numeric range controls to the
' tick size and starts a one-second timer, which rebases the tower once quote data is ready.
' Reading Order walks the tower's price points recursively through AddPriceGroup, building one
' child order per valid point and attaching strategies from the shared Conditions dictionary.
' SaveLayout and LoadLayout round-trip the form through a "Tower" XML element. Several boolean
' flags block re-entry and hold back change notifications while the form or a selected point is
' being loaded.
Imports garleDor.Abstracts
Imports garleDor.Interfaces
Imports garleDor.FI
Imports System.Windows.Threading
Imports ThisAddIn.DD
Imports ThisAddIn.OrderEntry
Imports ThisAddIn.OrderEntry.UIMethods
Imports ThisAddIn.Utility

''' <summary>
''' Several interfaces are served by the same few members. The Order getter backs both
''' IBacktestOrderForm and IDataForm.DataFormItem. Save and Load back ISaveLoad, clipboard copy and
''' paste, and export.
''' </summary>
Public NotInheritable Class Order_Price_Tower
    Implements IBacktestOrderForm,
               ICreateOrders,
               ISaveLoad,
               IChangeOrderButtonState,
               IQuote,
               IExport,
               IDataForm,
               INewOrderForm,
               ILayout,
               IFormDataChanged,
               IDisposable

    ''' <summary>
    ''' Bracketed_Normal is the only member, and it is also the default of ApplicationMode.
    ''' </summary>
    Enum EnumApplicationMode
        Bracketed_Normal
    End Enum

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive its selection, price, update and
    ''' removal events. Dispose sets it to Nothing, which detaches those handlers.
    ''' </summary>
    Friend WithEvents Tower As New PriceTowerControl
    ''' <summary>
    ''' The header that holds the symbol entry. LoadMe moves its QuoteView out of it and places the
    ''' view beside it in PanelEXPQuote.
    ''' </summary>
    Private WithEvents QuoteEntry1 As New Order_Quote_Header
    ''' <summary>
    ''' Sits in the fixed 48-pixel first row of PanelPriceTower, above the tower. It stays collapsed
    ''' until a valid quote is shown.
    ''' </summary>
    Private WithEvents QuoteView2 As New QuoteView
    Private WithEvents ConditionSelector1 As New ConditionSelector
    Public Event OnAccuracyChanged(e As Decimal)
    Public Event OnGridSelectionChangedByMouse(SelectedQuote As Quote)
    ''' <summary>
    ''' Keys are the strategy key IDs from PriceTowerPricePoint.GetStratgeyKeyID, or the literal
    ''' "Cancel" for strategies that go to the top-level order's CancelConditions. The entry for a
    ''' key may hold a Nothing strategy when it was added only as a placeholder for the condition
    ''' dialog.
    ''' </summary>
    Public Property Conditions As New Dictionary(Of String, MarketConditionSettingReference) Implements ICondition.Conditions
    ''' <summary>
    ''' Becomes True only after LoadMe has finished. HandleIncrementRangePrecisionChanged checks it,
    ''' so value-changed events raised during construction do not call Tower.Update.
    ''' </summary>
    Private bisInitialized As Boolean
    Public Event OnFormChanged() Implements IFormDataChanged.OnFormChanged
    Public Property ApplicationMode As EnumApplicationMode = EnumApplicationMode.Bracketed_Normal
    Public Property MaxEntryPoints As Integer = 1
    Public Property MaxTargetPoints As Integer = 2
    Public Property MaxStopPoints As Integer = 2

    ''' <summary>
    ''' Passes straight through to the Visibility of PanelDetails.
    ''' </summary>
    Public Property ShowDetails As Visibility
        Get
            Return PanelDetails.Visibility
        End Get
        Set(value As Visibility)
            PanelDetails.Visibility = value
        End Set
    End Property

    ''' <summary>
    ''' Passes straight through to the tower's display mode.
    ''' </summary>
    Public Property PriceDisplayMode As PriceTowerControl.EnumPriceDisplayMode
        Get
            Return Tower.PriceDisplayMode
        End Get
        Set(value As PriceTowerControl.EnumPriceDisplayMode)
            Tower.PriceDisplayMode = value
        End Set
    End Property

    Public Property AppendOptimizationControls As Boolean Implements IBacktestOrderForm.AppendOptimizationControls
        Get
            Return ConditionSelector1.AppendOptimizationControls
        End Get
        Set(value As Boolean)
            ConditionSelector1.AppendOptimizationControls = value
        End Set
    End Property

    ''' <summary>
    ''' When True, the Order getter asks the user before accepting an order action that is not an
    ''' entry action for a bracketed order.
    ''' </summary>
    Private Property ShowEntryConversionCorrectionMessage As Boolean
    ''' <summary>
    ''' InitializeComponent must run first because LoadMe uses the panels declared in XAML.
    ''' </summary>
    Sub New()
        InitializeComponent()
        LoadMe()
        bisInitialized = True
    End Sub

    ''' <summary>
    ''' Clears both loading flags, so change notifications, quote view updates and quantity changes
    ''' are handled only after the control has loaded.
    ''' </summary>
    Private Sub _Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        bisLoadingFormDataInProcess = False
        bisFormLoading = False
    End Sub

    Private Sub LoadMe()
        ' Stays True for the rest of construction until the Loaded handler clears it. This keeps
        ' NotifyFormIsChanged and UpdateView quiet while the layout is built.
        bisFormLoading = True
        StackConditions.Children.Add(ConditionSelector1)
        ' The AON panel is shown only when the primary provider supports all-or-none orders. The
        ' Order getter copies the AON checkbox only while this panel is visible.
        AONStackPanel.Visibility = UIHelper.ToVisibilityCollasped(MasterHolder.GetMaster.PrimaryProvider.SupportsAONOrders)
        ConditionSelector1.MinWidth = 80
        StackAccounts.Visibility = Windows.Visibility.Collapsed
        StackRouting.Visibility = Windows.Visibility.Collapsed
        ' The first row is fixed at 48 pixels for QuoteView2 and the second row takes the rest for
        ' the tower. The same 48 is subtracted in HandleLayout and in QuoteView2_SizeChanged.
        Dim dummyRowEntry As New RowDefinition
        Dim dummyRowTower As New RowDefinition

        With PanelPriceTower.Children
            .Add(QuoteView2)
            .Add(Tower)
        End With

        dummyRowEntry.Height = New GridLength(48)
        dummyRowTower.Height = New GridLength(1, GridUnitType.Star)

        With PanelPriceTower
            .RowDefinitions.Add(dummyRowEntry)
            .RowDefinitions.Add(dummyRowTower)
        End With

        Grid.SetRow(QuoteView2, 0)
        Grid.SetRow(Tower, 1)


        ' Sets up the header's quote view as a compact order view that shows price, change and
        ' company but hides bid and ask.
        With QuoteEntry1.QuoteView

            .HideBidAsk = True
            .DisplayMode = QuoteView.EnumDisplayMode.Big_OrderView
            .HideCompany = False
            .Height = 30
            .DynamicallyAdjustSize = False
            .HideChange = False
            .HidePrice = False
            .Margin = New Thickness(12, 0, 0, 0)
            .SuspendSubscriptionRemoval = True

        End With

        QuoteEntry1.Margin = New Thickness(10, 0, 0, 0)
        QuoteEntry1.Symbol.Width = 55
        QuoteEntry1.Height = 38

        With QuoteView2
            .DisplayMode = QuoteView.EnumDisplayMode.Grid
            .SuspendSubscriptionRemoval = True
        End With

        ' A WPF element can have only one parent, so the quote view is detached from the header
        ' before both are added to PanelEXPQuote below.
        QuoteEntry1.RemoveQuoteViewFromParent()

        PanelEXPQuote.Children.Add(QuoteEntry1)
        PanelEXPQuote.Children.Add(QuoteEntry1.QuoteView)

        ' Both quote displays start collapsed. UpdateView makes them visible once the first quote
        ' is handled.
        QuoteView2.Visibility = Windows.Visibility.Collapsed
        QuoteEntry1.QuoteView.Visibility = Windows.Visibility.Collapsed
        ' Forwards the header quote view's updates to UpdateView. Dispose removes this handler
        ' before disposing the header.
        AddHandler QuoteEntry1.QuoteView.OnUpdateView, AddressOf UpdateView
        UIHelper.MakeHitTestable(LayoutRoot)
    End Sub

    ''' <summary>
    ''' Polls once per second after StartAutoUpdate until the quote has data, then hands off to
    ''' UpdateTower.
    ''' </summary>
    Private WithEvents AutoUpdate As New DispatcherTimer

    ''' <summary>
    ''' Hit testing is turned off while the prices are restored from their temporary copies, the
    ''' temporary copies are zeroed, and the points are shifted to the new quote. This keeps clicks
    ''' from landing while prices are changing.
    ''' </summary>
    Private Sub Update(A As Quote)
        Tower.IsHitTestVisible = False
        Tower.PricePoints.MoveTempPriceToPrice()
        Tower.PricePoints.SetAllTempPricesToZero()
        ShiftPricesAfterQuoteChange(A)
        Tower.IsHitTestVisible = True
    End Sub

    ''' <summary>
    ''' Looks up the live quote in the quote pool by the current quote's RowID. The timer stops when
    ''' that quote has data and the tower can update. It also stops as soon as the current quote is
    ''' not valid, so an unusable symbol does not poll forever. If the pool returns Nothing for a
    ''' valid quote, polling continues.
    ''' </summary>
    Private Sub AutoUpdate_Tick(sender As Object, e As EventArgs) Handles AutoUpdate.Tick
        Dim Q = DirectCast(MasterHolder.GetMaster.DataManager.PoolOfQuotes.GetByRowID(Quote.RowID), Quote)
        If Q IsNot Nothing AndAlso
           Q.IsAnyDataReady AndAlso
           Tower.CanUpdate Then
            AutoUpdate.Stop()
            UpdateTower(Q)
        End If
        If Not Quote.IsValid Then AutoUpdate.Stop()
        Q = Nothing
    End Sub

    ''' <summary>
    ''' Uses a 1000 ms interval. Calling this while the timer is already running only resets the
    ''' interval.
    ''' </summary>
    Private Sub StartAutoUpdate()
        AutoUpdate.Interval = TimeSpan.FromMilliseconds(1000)
        AutoUpdate.Start()
    End Sub

    ''' <summary>
    ''' BasePrice becomes the first positive value among last, bid and ask. The prices are parked in
    ''' their temporary copies first, because Update moves them back before shifting, and
    ''' Tower.Update then redraws.
    ''' </summary>
    Private Sub UpdateTower(A As Quote)
        Tower.BasePrice = A.GetFirstPriceAboveZeroOfLast_Bid_ASk
        Tower.PricePoints.MovePriceToTempPrice()
        Update(A)
        Tower.Update()
    End Sub

    ''' <summary>
    ''' Holds a copy of the last quote UpdateView acted on. It is compared with each incoming quote
    ''' to skip repeated updates for the same symbol.
    ''' </summary>
    Private OnGridSelectionChangedByMouseQuote As New Quote
    Private bisUpdatingViewByTimer As Boolean
    Private bisClosing As Boolean
    Private bisFormLoading As Boolean
    Private _GridLocation As Single

    ''' <summary>
    ''' Runs only when the incoming quote differs from the stored copy, or when the stored copy
    ''' still had no data. A quote without data starts the polling timer, while one with data
    ''' rebases the tower at once. bisUpdatingViewByTimer blocks re-entry. Exceptions are swallowed,
    ''' and the flag is reset afterwards either way.
    ''' </summary>
    Friend Sub UpdateView(ByVal q As Quote)

        If bisUpdatingViewByTimer OrElse bisFormLoading Then Exit Sub

        Try

            If q Is Nothing OrElse bisClosing Then
                Exit Sub
            End If
            bisUpdatingViewByTimer = True

            If Not OnGridSelectionChangedByMouseQuote.IsTheSame(q) OrElse
               Not OnGridSelectionChangedByMouseQuote.IsAnyDataReady Then

                OnGridSelectionChangedByMouseQuote.CopyFrom(q)

                If q.IsAnyDataReady = False Then
                    StartAutoUpdate()
                Else
                    UpdateTower(q)

                End If

                QuoteEntry1.QuoteView.Visibility = Windows.Visibility.Visible
                QuoteView2.Visibility = Windows.Visibility.Visible
            End If

        Catch ex As Exception
        End Try
        bisUpdatingViewByTimer = False
    End Sub

    Private Sub Toggle(A As UIElement)
        ' Collapsed becomes Visible; Visible or Hidden becomes Collapsed.
        A.Visibility = If(A.Visibility = Windows.Visibility.Collapsed, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Option quotes get the option action list and everything else gets the stock list. The combo
    ''' box is rebuilt only when its first item's Tag differs from the first action of the new list,
    ''' so staying on the same instrument type keeps the user's selection.
    ''' </summary>
    Friend Sub LoadOrderActionTypes()

        Dim newOrderActions = OrderBase.GetStockOrderActionTypes
        If Quote IsNot Nothing Then
            If Quote.type = Abstracts.Quote.Enumtype.Option Then

                newOrderActions = OrderBase.GetOptionOrderActionTypes

            End If
        End If

        'get first item from list and compare with current list
        If OrderAction.Items.Count > 0 Then
            If DirectCast(OrderAction.Items.Item(0), ComboBoxItem).Tag = newOrderActions.First Then
                Exit Sub
            End If
        End If

        OrderAction.Items.Clear()
        For Each i As OrderBase.enumOrderAction In newOrderActions
            OrderAction.Items.Add(UIHelper.GetListItemByEnum(i))
        Next

    End Sub

    ''' <summary>
    ''' Sets the stop price and switches the price type to Stop. limitPrice is left as it was; for
    ''' an entry point it still holds the point's price.
    ''' </summary>
    Private Sub AddStopPrice(A As Order, B As Decimal)
        A.stopPrice = B
        A.priceType = OrderBase.EnumPriceType.Stop

    End Sub
    'A Must Be Top Level Order

    Private Sub AttachConditions(A As Order, ByVal B As OrderBase.EnumTriggerType, C As Quote, D As Single, E As Boolean)
        ' Attaches trigger conditions for the given trigger type, quote, price and short flag. It
        ' is used only for trailing trigger types that carry conditions.
        Abstracts.Order.AttachTriggerConditionsBase(A, B, C, D, E)
    End Sub

    ''' <summary>
    ''' The file holds the form layout from Save, not the built Order. Its name is base_Name plus
    ''' the ".ids_BracketedOrder" extension inside the given folder.
    ''' </summary>
    Friend Sub ExportOrder(path As String, base_Name As String)
        path = IO.Path.Combine(path, base_Name & ".ids_BracketedOrder")
        MasterHolder.GetMaster.Applications.IO.SaveDirect(Save, path)
    End Sub

    ''' <summary>
    ''' Continues only for trigger types other than UserCondition, StopMarket, None and StopLimit,
    ''' except that StopLimit on a Target leg also continues. When it continues, the leg gets
    ''' trigger conditions and becomes MarketOnClose with zero stop and limit prices, so the
    ''' condition fires it. Example: StopLimit on a StopDropDown leg returns without changes, while
    ''' StopLimit on a Target leg is converted.
    ''' </summary>
    Private Sub AttachConditionStopStart(A As Order, B As OrderBase.EnumTriggerType, C As Quote, D As Single, E As Boolean)

        If B = OrderBase.EnumTriggerType.UserCondition Then Exit Sub
        If B = OrderBase.EnumTriggerType.StopMarket Then Exit Sub
        If B = OrderBase.EnumTriggerType.None OrElse B = OrderBase.EnumTriggerType.StopLimit Then
            If A.OrderPointType = OrderBase.EnumOrderPointType.Target AndAlso
                B = OrderBase.EnumTriggerType.StopLimit Then

            Else
                Exit Sub
            End If
        End If

        Abstracts.Order.AttachTriggerConditionsBase(A, B, C, D, E)

        A.priceType = OrderBase.EnumPriceType.MarketOnClose
        A.stopPrice = 0
        A.limitPrice = 0

    End Sub

    ''' <summary>
    ''' Builds one child order from price point C and adds it to B, then recurses into C's own
    ''' positive-priced child points with the new order as their parent. Every level copies its base
    ''' fields from A, the top-level template, not from its immediate parent. Legs that are not
    ''' fully valid are skipped together with their whole subtree.
    ''' </summary>
    Private Sub AddPriceGroup(A As Order, B As Order, C As PriceTowerPricePoint, D As Quote)


        If Not C.IsFullyValidOrder Then
            Exit Sub
        End If

        ' Starts from a copy of the template, so the quote, term, session and alerts come from the
        ' top level. Each field set below replaces the copied value with the point's own.
        Dim NewPoint As New Order
        With NewPoint
            .CopyFrom(A)
            .ItemGUID = C.ItemGUID
            .limitPrice = C.Price
            ' An Entry point gets the entry form of the template's action, and any other point
            ' gets the exit form.
            .orderAction = GetOrderAction(C.PriceGroup, A.orderAction)
            .orderedQuantity = C.orderedQuantity
            .priceType = GetPriceType(C.PriceGroup)
            .OrderPointType = GetOrderPointType(C.PriceGroup)
            .trailPrice = C.Trail.TrailPrice
            .TrailByType = C.Trail.TrailByType
            .IsLinked = C.Trail.Linked
            .IsContingentParallel = C.IsContingentParallel
            .CancelledOrderBehavior = C.CancelledOrderBehavior
            .PendingOrderBehavior = C.PendingOrderBehavior
            .RejectedOrderBehavior = C.RejectedOrderBehavior
            .allOrNone = A.allOrNone

        End With

        '-----------------------------------
        ConvertValueToShares(NewPoint)

        ' For stop-limit and stop-market triggers, the point's price is moved into stopPrice and
        ' limitPrice is cleared. The trigger-specific branches below may overwrite these fields
        ' again.
        If C.Trail.TriggerType = OrderBase.EnumTriggerType.StopLimit OrElse
            C.Trail.TriggerType = OrderBase.EnumTriggerType.StopMarket Then
            With NewPoint
                .priceType = Abstracts.Order.ConvertToEnumPriceType(C.Trail.TriggerType)
                .stopPrice = C.Price
                .limitPrice = 0
            End With

        End If


        ' Records the point's price before the branches below move it between limit, stop and
        ' offset fields.
        NewPoint.OriginalLegPrice = C.Price
        NewPoint.RelativePriceLegType = C.RelativePriceLegType

        '-----------------------------------

        If Tower.PricePoints.Trails(C.Trail.TriggerType) Then
            ' Trailing trigger types take their price type and follow price from the tower's
            ' conversion tables. Only some of them also attach trigger conditions.
            With NewPoint
                .priceType = Tower.PricePoints.ConvertTrail(C.Trail.TriggerType)
                .conditionFollowPrice = Tower.PricePoints.ConvertToFollowPrice(C.Trail.TriggerType)
            End With

            If Tower.PricePoints.TrailsWithConditions(C.Trail.TriggerType) Then
                AttachConditions(NewPoint, C.Trail.TriggerType, QuoteEntry1.Quote, C.Price, NewPoint.IsSoldShort)
            End If
        Else
            ' For special limit and stop types the offset is carried in VariablePriceOffset
            ' instead of trailPrice, and the point's price becomes the limit or stop price.
            If Tower.PricePoints.IsSpecialLimitType(C.Trail.TriggerType) Then

                With NewPoint
                    .priceType = Tower.PricePoints.ConvertSpecialLimit(C.Trail.TriggerType)
                    .limitPrice = GetPriceOffsetLast(C, NewPoint)
                    .VariablePriceOffset = .trailPrice
                    .trailPrice = 0
                End With

            ElseIf Tower.PricePoints.IsSpecialStopType(C.Trail.TriggerType) Then

                With NewPoint
                    .priceType = Tower.PricePoints.ConvertSpecialStop(C.Trail.TriggerType)
                    .stopPrice = GetPriceOffsetLast(C, NewPoint)
                    .VariablePriceOffset = .trailPrice
                    .trailPrice = 0
                End With

            ElseIf C.Trail.TriggerType = OrderBase.EnumTriggerType.None Then

                ' With no trigger, the leg is a plain limit order at the point's price.
                With NewPoint
                    .priceType = OrderBase.EnumPriceType.Limit
                    .stopPrice = 0
                    .limitPrice = C.Price
                End With

            ElseIf C.Trail.TriggerType = OrderBase.EnumTriggerType.StopLimit Then

                ' A StopLimit reaches here only when it is neither trailing nor a special type. An
                ' Entry leg gets Stop with stopPrice set to the point's price. Stop and Target
                ' legs go to AttachConditionStopStart, which changes only the Target leg. Other
                ' point groups keep the settings made above.
                Select Case C.PriceGroup
                    Case OrderBase.EnumOrderPointType.Entry
                        AddStopPrice(NewPoint, C.Price)

                    Case OrderBase.EnumOrderPointType.StopDropDown, OrderBase.EnumOrderPointType.Target

                        AttachConditionStopStart(NewPoint, OrderBase.EnumTriggerType.StopLimit, QuoteEntry1.Quote, C.Price, NewPoint.IsSoldShort)

                End Select

            Else
                ' Covers the remaining triggers, such as StopMarket and UserCondition. For
                ' StopMarket both calls return without changes, so the stop set earlier stands. A
                ' UserCondition leg gets its custom trigger from AttachTrailPrice.
                AttachConditionStopStart(NewPoint, C.Trail.TriggerType, QuoteEntry1.Quote, C.Price, NewPoint.IsSoldShort)
                AttachTrailPrice(NewPoint, C.Trail)
            End If
        End If

        ''--------------------
        AttachStrategies(NewPoint, PriceTowerPricePoint.GetStratgeyKeyID(C))
        '--------------------

        For Each s In C.Orders
            ' Only child points with a positive price become child legs. Unpriced placeholders are
            ' left out of the order.
            If TypeOf s Is PriceTowerPricePoint Then
                If DirectCast(s, PriceTowerPricePoint).Price > 0 Then
                    AddPriceGroup(A, NewPoint, DirectCast(s, PriceTowerPricePoint), D)
                End If
            End If
        Next

        ' Set after the children are built. An Entry leg, or any leg that has child points, is
        ' Primary; a leaf leg is LinkedLeg.
        NewPoint.orderType = GetOrderType(C)

        ' The child is added only after its whole subtree exists, so B receives a complete branch.
        B.Orders.Add(NewPoint)

    End Sub

    ''' <summary>
    ''' Holds the order built by the most recent read of Order.
    ''' </summary>
    Private _Order As Order

    ''' <summary>
    ''' Each read builds a new order from the current form state, and assigning does nothing. The
    ''' user's action and quantity go on the top level first. A copy with no children then serves as
    ''' the template for every leg. Afterwards the top level is turned into a template or group
    ''' container, and its group type is decided by which points exist. Any exception leaves the
    ''' order as far as it was built.
    ''' </summary>
    Public Property Order As Order Implements IBacktestOrderForm.Order
        Get
            ' Defaults that every built order starts from: normal session, good-till-cancelled,
            ' and a limit price type.
            _Order = New Order
            Dim SubAction_OrderAction = OrderBase.enumOrderAction.none
            With _Order
                .marketSession = OrderBase.EnumMarketSession.Normal
                .orderTerm = OrderBase.EnumOrderTerm.GTC
                .priceType = OrderBase.EnumPriceType.Limit
            End With

            Try

                With _Order
                    .AlertTarget = AlertSelector1.AlertTarget.AlertTarget
                    .AlertSound = AlertSelector1.AlertTarget.AlertSound

                    ' The action comes from the selected item's Tag. With nothing selected it is
                    ' none.
                    If OrderAction.SelectedItem Is Nothing Then
                        .orderAction = OrderBase.enumOrderAction.none
                    Else

                        .orderAction = DirectCast(OrderAction.SelectedItem, ComboBoxItem).Tag
                    End If

                    ' Keeps the user's action, because the top-level action is reset to none
                    ' further down before the entry-action check compares against it.
                    SubAction_OrderAction = .orderAction

                    ' Text that is not numeric gives 0. Numeric text is converted to Integer by
                    ' the implicit VB conversion, so a fractional quantity is rounded rather than
                    ' rejected.
                    Dim bQuantitybase As Integer = 0

                    'error checking
                    Try
                        Dim s As String = Quantity.Text
                        Dim d As Single = 0

                        bQuantitybase = If(Single.TryParse(s, d), Quantity.Text, 0)
                    Catch
                    End Try

                    ' The pooled quote for the header's symbol supplies both the money conversion
                    ' and the quote data stored on the order.
                    Dim SmartQuote As Quote = MasterHolder.GetMaster.Applications.Data.GetQuoteOrAdd(QuoteEntry1.Quote.symbol)

                    ' In money mode the typed value is treated as an amount and converted to whole
                    ' shares at the last trade, rounding down. It becomes 0 when there is no last
                    ' trade.
                    If ConvertFromMoneyToShares.IsChecked = True Then
                        'convert value to shares first
                        bQuantitybase = ConvertValueToShares(bQuantitybase, SmartQuote.Copy)
                    End If

                    ' If loading the quote or setting the quantity fails, the order is returned
                    ' with only its defaults, action and alerts, and no legs.
                    Try
                        .Quote.Load(SmartQuote.Save)
                        .orderedQuantity = bQuantitybase
                        .EntryQuantity = .orderedQuantity
                    Catch ex As Exception
                        Return _Order
                    End Try

                    'add entry point if exist
                    If Tower.PricePoints.HasEntry Then
                        ' When an entry point exists, the top level carries the entry price as a
                        ' limit before the template is copied from it.
                        With _Order
                            .limitPrice = Tower.PricePoints.Entry.Price
                            .orderAction = _Order.orderAction
                            .priceType = OrderBase.EnumPriceType.Limit
                        End With
                    End If

                    ' The template copies the top level before it is turned into a container.
                    ' Clearing its children keeps legs from inheriting sub-orders.
                    Dim Parent = _Order.Copy

                    Parent.Orders.Clear()
                    ' IsChecked is nullable. AON is copied only when it is checked and the AON
                    ' panel is shown; otherwise it is False.
                    Parent.allOrNone = If(AON.IsChecked AndAlso AONStackPanel.Visibility = Windows.Visibility.Visible, AON.IsChecked, False)

                    Try
                        ' The entry point is unlinked before the legs are built. Without an entry
                        ' point, FirstOrDefault gives Nothing, the With block throws, and the
                        ' empty Catch lets building continue.
                        With Tower.PricePoints.Items.Where(Function(p) p.PriceGroup = OrderBase.EnumOrderPointType.Entry).FirstOrDefault
                            .IsLinked = False
                        End With

                    Catch
                    End Try

                    ' Each positive-priced point becomes a child leg of the top-level order
                    ' through the recursive AddPriceGroup. The legs take their actions from the
                    ' user's action, which is still on the template at this point.
                    Tower.PricePoints.Items.Where(Function(p) p.Price > 0).ToList.ForEach(Sub(p) AddPriceGroup(Parent, _Order, p, SmartQuote))
                    Parent = Nothing


                    '-------------------------------------------------
                    'hack to work around
                    'part of orderValidationManager
                    '-------------------------------------------------
                    With _Order

                        ' Once the legs exist, the top level becomes an action-less template. Its
                        ' group type is refined below.
                        .orderAction = OrderBase.enumOrderAction.none
                        .priceType = OrderBase.EnumPriceType.None
                        .orderType = OrderBase.EnumOrderType.Template
                        .groupOrderType = OrderBase.EnumGroupOrderType.Template

                    End With

                    ' An entry with a stop or target makes a Bracketed group. A stop or target
                    ' without an entry makes a Primary group that ignores the associated order
                    ' number. An entry alone, or no points, leaves the group type as Template.
                    If (Tower.PricePoints.HasStop OrElse Tower.PricePoints.HasTarget) AndAlso Tower.PricePoints.HasEntry Then
                        _Order.groupOrderType = OrderBase.EnumGroupOrderType.Bracketed
                    End If

                    If (Tower.PricePoints.HasStop OrElse Tower.PricePoints.HasTarget) AndAlso Not Tower.PricePoints.HasEntry Then
                        _Order.groupOrderType = OrderBase.EnumGroupOrderType.Primary
                        _Order.IgnoreAssociatedOrderNumber = True
                    End If

                    ' Runs after the group type is set, so the rules see the final grouping.
                    _Order.ApplyRules()

                    ' Only for bracketed orders whose selected action is not already an entry
                    ' action, and only when the warning is enabled. Choosing Cancel strips the
                    ' order down to an empty shell with no action, legs, types or leg conditions.
                    ' Choosing OK leaves it unchanged, since the legs already carry entry or exit
                    ' actions.
                    If Tower.PricePoints.HasEntry AndAlso
                      (Tower.PricePoints.HasStop OrElse Tower.PricePoints.HasTarget) Then
                        If SubAction_OrderAction <> OrderBase.GetEntryActionType(SubAction_OrderAction) Then
                            If ShowEntryConversionCorrectionMessage Then
                                Dim msg As String = String.Format("Warning the order action will be converted to '{0} because the entry point must be a type that enters a trade. Continue?", OrderBase.GetEntryActionType(SubAction_OrderAction).ToString.Replace("_", " "))
                                If MessagePlusBox.Show(msg, "Warning", MessageBoxButton.OKCancel) = MessageBoxResult.Cancel Then
                                    With _Order
                                        .DropLegConditions()
                                        .orderAction = OrderBase.enumOrderAction.none
                                        .Orders.Clear()
                                        .orderType = OrderBase.EnumOrderType.none
                                        .groupOrderType = OrderBase.EnumGroupOrderType.none
                                    End With

                                End If
                            End If
                        End If
                    End If

                    _Order.OrderOrigin = OrderOrigin

                    ' Strategies stored under the "Cancel" key go into the top-level order's
                    ' cancel conditions.
                    AttachStrategies(_Order, "Cancel")
                    _Order.TimeStamp()

                    ' The symbol selector is copied only when it is set and has symbols to
                    ' process.
                    If SymbolSelectorSetting IsNot Nothing Then
                        If SymbolSelectorSetting.HasSymbolsToProccess Then
                            _Order.SymbolSelector.CopyFrom(SymbolSelectorSetting)
                        End If
                    End If

                End With


            Catch ex As Exception
            End Try

            ' Any exception in the block above is swallowed, so callers may get a partly built
            ' order.
            Return _Order
        End Get
        Set(value As Order)
        End Set
    End Property

    Public Property OrderOrigin As OrderBase.EnumOrderOrigin = OrderBase.EnumOrderOrigin.User
    Public Event OnQuoteChanged(Q As Quote) Implements IQuote.OnQuoteChanged
    ''' <summary>
    ''' Assigning Nothing is treated as a new empty Quote. A quote that cannot be ordered, or that
    ''' is the same as the current one, is ignored. So Load_QuoteChanged runs once for each distinct
    ''' quote that can be ordered.
    ''' </summary>
    Public Property Quote As Quote Implements IQuote.Quote
        Get
            Return QuoteEntry1.Quote
        End Get
        Set(ByVal value As Quote)
            If value Is Nothing Then
                value = New Quote
            End If

            If Not value.CanOrder Then Exit Property

            If QuoteEntry1.Quote IsNot Nothing Then
                If value.IsTheSame(QuoteEntry1.Quote) Then
                    Exit Property
                End If
            End If

            QuoteEntry1.Quote = value
            Load_QuoteChanged(value)
        End Set
    End Property

    ''' <summary>
    ''' bisClosing is set only at the end, so a second call does nothing. Child panels are cleared
    ''' before their controls are disposed. The header's update handler is removed before the header
    ''' is disposed. Setting the WithEvents timer, quote view and tower to Nothing also detaches
    ''' their Handles-clause handlers.
    ''' </summary>
    Protected Overloads Sub Dispose(ByVal disposing As Boolean)
        If bisClosing Then
            Exit Sub
        End If

        If disposing Then
            'dispose managed state (managed objects).
            PanelEXPQuote.Children.Clear()
            PanelPriceTower.Children.Clear()

            StackConditions.Children.Clear()
            StackAccounts.Children.Clear()
            StackRouting.Children.Clear()

            AutoUpdate.Stop()
            AutoUpdate = Nothing

            ConditionSelector1.Dispose()
            ConditionSelector1 = Nothing

            OnGridSelectionChangedByMouseQuote = Nothing

            OrderAction.Items.Clear()

            If PanelEXPQuote IsNot Nothing Then
                PanelEXPQuote.Children.Clear()
            End If

            If QuoteEntry1 IsNot Nothing Then
                If QuoteEntry1.QuoteView IsNot Nothing Then
                    RemoveHandler QuoteEntry1.QuoteView.OnUpdateView, AddressOf UpdateView
                End If
                QuoteEntry1.Dispose()
            End If

            If QuoteView2 IsNot Nothing Then
                QuoteView2.Dispose()
            End If
            QuoteView2 = Nothing

            If Tower IsNot Nothing Then
                Tower.Dispose()
            End If
            Tower = Nothing


            LayoutRoot.Children.Clear()

        End If

        bisClosing = True
    End Sub

    ''' <summary>
    ''' Standard dispose pattern: releases managed state and skips finalization.
    ''' </summary>
    Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Event DataChanged(sender As Object) Implements IDataForm.DataChanged

    ''' <summary>
    ''' Raises both the layout-change event and the data-form event, but not while the form is
    ''' loading.
    ''' </summary>
    Friend Sub NotifyFormIsChanged()
        If bisFormLoading = True Then Exit Sub
        RaiseEvent OnFormChanged()
        RaiseEvent DataChanged(Me)
    End Sub

    ''' <summary>
    ''' Stops polling, sets the loading flags, clears the tower and resets the quote before reading
    ''' the "Tower" element. A missing attribute takes the default given in each call. Loading flags
    ''' are cleared only just before the tower and increment handlers run, because those handlers
    ''' return early while bisFormLoading is True.
    ''' </summary>
    Public Sub LoadLayout(ByVal e As System.Xml.Linq.XElement) Implements ILayout.LoadLayout
        SelectedPoint = Nothing
        Dim os As System.Xml.Linq.XElement = e.Element("Tower")

        AutoUpdate.Stop()

        bisFormLoading = True
        Tower.IsLoading = True
        Tower.ClearFormData()
        ' Goes through the Quote setter, which turns Nothing into a new empty quote.
        Quote = Nothing

        Try
            If os Is Nothing Then
                Quote = New Quote
            Else
                If os.Element("Quote") IsNot Nothing Then
                    ' The saved quote is the first child node of the Quote element. If it fails to
                    ' load, the empty Catch keeps whatever quote was set before.
                    Quote = New Quote(os.Element("Quote").FirstNode)
                End If
            End If

        Catch ex As Exception
        End Try

        QuoteView2.LoadLayout(e)
        Quantity.Text = SuperSubBaseAbstract.LoadAttributeShared(os, "Quantity", 0)
        Dim version As Integer


        Try
            Me.NumericIncrementRange.Value = SuperSubBaseAbstract.LoadAttributeShared(os, "NumericIncrementRange", 0.01)

        Catch ex As Exception

        End Try

        Try
            Me.NumericScaleRange.Value = SuperSubBaseAbstract.LoadAttributeShared(os, "NumericScaleRange", 1)

        Catch ex As Exception

        End Try


        Try
            If OrderAction.Items.Count > 0 Then
                ' The saved index is applied only when the action list has items. The list is
                ' filled by LoadOrderActionTypes when the quote above is set.
                OrderAction.SelectedIndex = SuperSubBaseAbstract.LoadAttributeShared(os, "OrderAction", 0)
            End If
        Catch
        End Try

        Try
            Me.NumericIncrementRange.Value = SuperSubBaseAbstract.LoadAttributeShared(os, "NumericIncrementRange", 0.01)

        Catch ex As Exception

        End Try

        Try
            Me.NumericScaleRange.Value = SuperSubBaseAbstract.LoadAttributeShared(os, "NumericScaleRange", 1)

        Catch ex As Exception

        End Try

        Try
            Me.NumericPrecision.Value = SuperSubBaseAbstract.LoadAttributeShared(os, "NumericPrecision", 2)

        Catch ex As Exception

        End Try


        version = SuperSubBaseAbstract.LoadAttributeShared(os, "Version", 0)
        Tower.PricePoints.LoadByKey(os, "PricePoints")

        If CommonShared.KeyExist(os, "SymbolSelectorSetting") Then
            SymbolSelectorSetting = New SymbolSelectorSetting
            SymbolSelectorSetting.LoadByKey(os, "SymbolSelectorSetting")
        End If

        ' Marks left over from earlier editing are cleared first. Then only duplicate
        ' primary-level points are marked and removed, so no other point is lost on load.
        With Tower.PricePoints
            .UnMarkAllForRemoval()
            .MarkAllPrimaryLevelDuplicatesForRemoval()
            .RemoveAllMarked()
        End With

        ' If setting the quote above ran Load_QuoteChanged, the polling timer was restarted. In
        ' that case UpdateTower may replace this saved base price once quote data arrives.
        Tower.BasePrice = SuperSubBaseAbstract.LoadAttributeShared(os, "TargetBasePrice", 0)

        ConvertFromMoneyToShares.IsChecked = SuperSubBaseAbstract.LoadAttributeShared(os, "ConvertFromMoneyToShares", False)

        AlertSelector1.LoadLayout(os)
        ConditionSelector1.LoadLayout(e)

        ' The dictionary and the selector's indicator are rebuilt from scratch, so conditions from
        ' a previously loaded layout do not carry over.
        Conditions.Clear()
        ConditionSelector1.ClearIndicator()
        If os IsNot Nothing AndAlso os.Element("Conditions") IsNot Nothing Then
            Dim xOrders As XElement = os.Element("Conditions")
            Dim c As MarketCondition = Nothing

            Dim conditionRef As New MarketConditionSettingReference
            Dim keyID = NameOf(MarketConditionSettingReference)


            For Each i In xOrders.Elements

                If i.Name.LocalName.Contains(keyID) Then

                    ' New-format entries carry their own key. Dictionary.Add throws on a repeated
                    ' key, so each saved key must be unique.
                    conditionRef = New MarketConditionSettingReference(i)

                    Conditions.Add(conditionRef.Key, conditionRef)

                Else
                    'Legacy, saved the wrong way, editing will be loss, due to incompatibility.
                    Conditions.Add(i.Name.LocalName, New MarketConditionSettingReference(i.Name.LocalName, i.Name.LocalName, New MarketCondition(i.FirstNode)))
                End If
            Next
            xOrders = Nothing

            ConditionSelector1.SetConditionIndicator(Conditions)
        End If

        _GridLocation = SuperSubBaseAbstract.LoadAttributeShared(os, "GridLocation", 0)

        ' Cleared here so the increment, precision and layout handlers called below actually push
        ' the loaded values into the tower.
        bisFormLoading = False
        Tower.IsLoading = False
        Tower.LoadLayout(e)
        HandleIncrementRangeChanged()
        HandleIncrementRangePrecisionChanged()
        HandleLayout()
        ' Lets each price point reflect whether a strategy is stored under its key.
        SyncAllConditionsWithPricePoints()

        'this will update pricePoints data, but not the actual order object
        'did this so the pricePoint object could be assigned a value for then acquring the order item (get)
        Tower.SyncOrderInformationForLoadingOnly()

        ' Refreshes the header's symbol-selector state and the quantity caption for the loaded
        ' money-mode setting.
        QuoteEntry1.UpdateTestBoxVisualState(SymbolSelectorSetting)
        ChangeSharesCaption()
    End Sub

    ''' <summary>
    ''' QuoteView2, the condition selector and the tower write directly into e. The form's own
    ''' values go into a child "Tower" element appended last, which LoadLayout reads back. Points
    ''' marked for removal are dropped before the price points are saved. If saving the quote fails,
    ''' an empty Quote element is written.
    ''' </summary>
    Public Sub SaveLayout(ByVal e As System.Xml.Linq.XElement) Implements ILayout.SaveLayout
        QuoteView2.SaveLayout(e)

        ConditionSelector1.SaveLayout(e)

        Dim obj As System.Xml.Linq.XElement = SuperSubBaseAbstract.CreateNewByName("Tower")

        Dim Q As System.Xml.Linq.XElement = SuperSubBaseAbstract.CreateNewByName("Quote")
        Try
            Q.Add(Quote.SaveMinimum)
        Catch ex As Exception
        End Try

        SuperSubBaseAbstract.SaveAttributeShared(obj, "TargetBasePrice", Tower.BasePrice)
        Tower.PricePoints.RemoveAllMarked()

        Tower.PricePoints.SaveToByKey(obj, "PricePoints")

        If SymbolSelectorSetting IsNot Nothing Then
            SymbolSelectorSetting.SaveToByKey(obj, "SymbolSelectorSetting")
        End If

        ' Written as 1.
        SuperSubBaseAbstract.SaveAttributeShared(obj, "Version", 1)
        SuperSubBaseAbstract.SaveAttributeShared(obj, "Quantity", Quantity.Text)
        SuperSubBaseAbstract.SaveAttributeShared(obj, "NumericIncrementRange", NumericIncrementRange.Value)
        SuperSubBaseAbstract.SaveAttributeShared(obj, "NumericScaleRange", NumericScaleRange.Value)
        SuperSubBaseAbstract.SaveAttributeShared(obj, "NumericPrecision", NumericPrecision.Value)
        SuperSubBaseAbstract.SaveAttributeShared(obj, "ConvertFromMoneyToShares", ConvertFromMoneyToShares.IsChecked)

        Try
            If OrderAction.SelectedItem IsNot Nothing Then
                SuperSubBaseAbstract.SaveAttributeShared(obj, "OrderAction", OrderAction.SelectedIndex)

            End If
        Catch
        End Try

        AlertSelector1.SaveLayout(obj)

        ' A Conditions element is written only when at least one entry has a non-Nothing
        ' reference, so placeholder-only dictionaries leave no element.
        If Conditions.Count > 0 Then
            Dim AtleastOne_Condition_Was_Saved As Boolean = False
            Dim C As System.Xml.Linq.XElement = SuperSubBaseAbstract.CreateNewByName("Conditions")

            For Each de In Conditions
                If de.Value IsNot Nothing Then
                    C.Add(de.Value.Save)
                    AtleastOne_Condition_Was_Saved = True
                End If
            Next

            If AtleastOne_Condition_Was_Saved Then
                obj.Add(C)
            End If
            C = Nothing
        End If


        Tower.SaveLayout(e)
        obj.Add(Q)
        e.Add(obj)
    End Sub

    Public Sub Configure()
        QuoteView2.Configure()
    End Sub

    ''' <summary>
    ''' The 48 pixels are the header row. Math.Abs keeps the sizes non-negative; before the first
    ''' layout ActualHeight is 0, which gives a height of 48. Any failure leaves the sizes
    ''' unchanged.
    ''' </summary>
    Private Sub HandleLayout()
        Try
            PanelTrade.Height = Math.Abs(LayoutRoot.ActualHeight - 48)
            PanelTrade.Width = Math.Abs(LayoutRoot.ActualWidth - (PanelInfo.ActualWidth + PanelTrade.Margin.Left))
            QuoteView2.Width = PanelTrade.Width
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Order_Price_Tower_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        HandleLayout()
    End Sub

    ''' <summary>
    ''' Re-raises grid mouse selection from the embedded quote view as this control's own event.
    ''' </summary>
    Private Sub QuoteView2_OnGridSelectionChangedByMouse(ByVal Q As Quote) Handles QuoteView2.OnGridSelectionChangedByMouse
        RaiseEvent OnGridSelectionChangedByMouse(Q)
    End Sub

    ''' <summary>
    ''' Quote updates in the grid view refresh the profit and loss figures.
    ''' </summary>
    Private Sub QuoteView2_OnUpdateView(ByVal q As Quote) Handles QuoteView2.OnUpdateView
        HandleProfitLoss()
    End Sub

    ''' <summary>
    ''' A symbol typed in the header takes the same path as the Quote setter, but without the
    ''' setter's same-quote and can-order checks.
    ''' </summary>
    Private Sub QuoteEntry1_OnQuoteChanged(ByVal Q As Quote) Handles QuoteEntry1.OnQuoteChanged
        Load_QuoteChanged(Q)
    End Sub

    ''' <summary>
    ''' Moves all points so that the lowest positive price lands on the quote's first positive value
    ''' among last, bid and ask. Example: points at 10, 11 and 12 with a new last of 50 give a
    ''' difference of 40, which is passed to ShiftPricesByDifference. With no priced points nothing
    ''' moves.
    ''' </summary>
    Public Sub ShiftPricesAfterQuoteChange(q As Quote)

        If Tower.PricePoints.Items.Where(Function(o) o.Price > 0).Count > 0 Then
            Dim BottomPrice = Tower.PricePoints.Items.Where(Function(o) o.Price > 0).Min(Function(o) o.Price)
            Dim DiffBetweenTop = q.GetFirstPriceAboveZeroOfLast_Bid_ASk - BottomPrice
            Tower.PricePoints.ShiftPricesByDifference(DiffBetweenTop)
        End If
    End Sub

    ''' <summary>
    ''' Raises OnQuoteChanged, then fits the numeric controls to the tick size. It resets BasePrice
    ''' to 0 and starts polling, so the tower rebases once data arrives. Finally it rebinds the grid
    ''' view and refreshes the action list, P/L, layout and change notification.
    ''' </summary>
    Private Sub Load_QuoteChanged(q As Quote)
        RaiseEvent OnQuoteChanged(q)

        If q.MinTick > 0 Then
            NumericPrecision.Minimum = 2
            ' The maximum precision is the number of decimal digits in the tick, read from its
            ' invariant-culture text. Example: 0.01 gives "0.01", so 2 digits; 0.005 gives 3.
            Dim tickParts = q.MinTick.ToString(System.Globalization.CultureInfo.InvariantCulture).Split("."c)
            NumericPrecision.Maximum = If(tickParts.Length > 1, tickParts(1).Length, 0)
            NumericPrecision.Increment = 1

            NumericIncrementRange.Minimum = q.MinTick
            NumericIncrementRange.Increment = q.MinTick
            ' The scale step is at least 0.5, so a tick of 0.01 gives 0.5 and a tick of 1 gives 1.
            ' The scale minimum equals that step.
            NumericScaleRange.Increment = Math.Max(0.5, q.MinTick)


            NumericScaleRange.Minimum = NumericScaleRange.Increment

            ' The increment is clamped so it is never smaller than one tick.
            If NumericIncrementRange.Value < NumericIncrementRange.Minimum Then
                NumericIncrementRange.Value = NumericIncrementRange.Minimum
            End If

            ' Precision is set to the tick's digit count whenever it differs.
            If NumericPrecision.Value <> NumericPrecision.Maximum Then
                NumericPrecision.Value = NumericPrecision.Maximum
            End If

        End If

        ' The grid view shows only for a valid quote.
        QuoteView2.Visibility = UIHelper.ToVisibilityCollasped(q.IsValid)
        Tower.BasePrice = 0
        StartAutoUpdate()
        QuoteView2.Bind(q)
        Me.LoadOrderActionTypes()
        HandleProfitLoss()
        HandleLayout()
        NotifyFormIsChanged()
    End Sub

    ''' <summary>
    ''' Releasing the mouse on the increment control refreshes the tower through the same guarded
    ''' path as a value change.
    ''' </summary>
    Private Sub SliderIncrementRange_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles NumericIncrementRange.MouseLeftButtonUp, NumericIncrementRange.MouseLeftButtonUp
        HandleIncrementRangePrecisionChanged()
    End Sub

    Private bisUpdatingPrices As Boolean
    Private bisLoadingFormDataInProcess As Boolean

    ''' <summary>
    ''' Pushes increment, precision and scale into the tower. It runs on Tower.BeforeUpdate.
    ''' bisLoadingFormDataInProcess stops it from re-entering itself. While it runs,
    ''' bisUpdatingPrices makes HandleIncrementRangePrecisionChanged skip. Exceptions from the tower
    ''' setters are swallowed.
    ''' </summary>
    Private Sub HandleIncrementRangeChanged()
        If bisLoadingFormDataInProcess Then Exit Sub
        If bisFormLoading Then Exit Sub
        bisUpdatingPrices = True
        bisLoadingFormDataInProcess = True
        Tower.Precision = NumericPrecision.Value

        Try
            Tower.Increment = NumericIncrementRange.Value
            Tower.Precision = NumericPrecision.Value
            Tower.PriceScale = NumericScaleRange.Value
        Catch ex As Exception
        End Try

        bisUpdatingPrices = False

        bisLoadingFormDataInProcess = False
    End Sub

    ''' <summary>
    ''' Redraws the tower after a value change, but only after construction has finished, outside
    ''' form loading, and when no price push is running. The flag keeps a nested change from
    ''' starting a second update.
    ''' </summary>
    Private Sub HandleIncrementRangePrecisionChanged()
        If bisUpdatingPrices = False AndAlso bisFormLoading = False AndAlso bisInitialized Then

            bisUpdatingPrices = True


            Try
                Tower.Update()
            Catch
            End Try
            bisUpdatingPrices = False
        End If
    End Sub

#Region "IChangeOrderButtonState"

    Public Event OnPlaceOrderEnable(ByVal bEnable As Boolean) Implements IChangeOrderButtonState.OnPlaceOrderEnable
    Public Event OnPlaceOrderVisibilty(ByVal Visibility As Windows.Visibility, ByVal Hittestable As Boolean) Implements IChangeOrderButtonState.OnPlaceOrderVisibilty
    ''' <summary>
    ''' Each finished tower update refreshes the P/L panels.
    ''' </summary>
    Private Sub Load_ProfitLossDetails() Handles Tower.AfterUpdate
        HandleProfitLoss()
    End Sub


#End Region


    Private bisUpdatingProfitLoss As Boolean

    ''' <summary>
    ''' Cost is the entry price times the entry quantity, shown only when an entry with a positive
    ''' quantity exists. Loss and profit compare the entry price with the stop and target prices at
    ''' their own quantities. Option quotes pass the flag that unit cost does not apply. All
    ''' quantities go through the money conversion first. Any exception leaves the panels as they
    ''' were.
    ''' </summary>
    Private Sub HandleProfitLoss()
        Dim sProfit_Loss_Format As String
        Dim Unit_Cost As Boolean
        Dim Profit As Single
        Dim Loss As Single
        Try

            PL_Loss.Visibility = UIHelper.ToVisibilityCollasped(Tower.PricePoints.HasPCTLoss)
            PL_Profit.Visibility = UIHelper.ToVisibilityCollasped(Tower.PricePoints.HasPCTGain)
            sProfit_Loss_Format = "{0}% - ${1}"

            Unit_Cost = Not Quote.IsOption

            Dim PLModel As New BracketOrderPlusPL
            ' With money mode off the quantity passes through unchanged. In money mode with no
            ' last trade it becomes 0, which hides the cost panel.
            Dim EntryQuantity As Integer = ConvertValueToShares(CInt(Tower.PricePoints.Entry.orderedQuantity))

            OrderLegsSummary.Text = "Order Legs : " & Tower.PricePoints.GetDeepValidOrderLegCount

            PanelPLCost.Visibility = UIHelper.ToVisibilityCollasped(EntryQuantity > 0 And
                                                       Tower.PricePoints.HasEntry)

            If PanelPLCost.Visibility = Windows.Visibility.Visible Then
                PLModel.Cost = FormatCurrency(MarketMath.Cost(Tower.PricePoints.Entry.Price, EntryQuantity, Not Unit_Cost), 2)
                PL_Cost.Content = PLModel.Cost
            End If

            If PL_Loss.Visibility = Windows.Visibility.Visible Then
                Loss = Math.Round(Math.Abs(MarketMath.Profit(Tower.PricePoints.Entry.Price,
                                                       Tower.PricePoints.Stop.Price,
                                                       ConvertValueToShares(CInt(Tower.PricePoints.Stop.orderedQuantity)),
                                                       Unit_Cost)), 2)

                PLModel.Loss = Loss

                PLModel.LossContent = String.Format(sProfit_Loss_Format, Tower.PricePoints.GetPCTLoss, FormatNumber(Math.Abs(Loss), 2))
                PL_Loss.Content = PLModel.LossContent

                PLModel.StopDifference = Tower.PricePoints.GetStopDifference

            End If

            If PL_Profit.Visibility = Windows.Visibility.Visible Then
                Profit = Math.Round(Math.Abs(MarketMath.Profit(Tower.PricePoints.Entry.Price,
                                             Tower.PricePoints.Target.Price,
                                             ConvertValueToShares(CInt(Tower.PricePoints.Target.orderedQuantity)),
                                             Unit_Cost)), 2)

                PLModel.Profit = Profit

                PLModel.ProfitContent = String.Format(sProfit_Loss_Format, Tower.PricePoints.GetPCTGain, FormatNumber(Math.Abs(Profit), 2))
                PL_Profit.Content = PLModel.ProfitContent

                PLModel.TargetDifference = Tower.PricePoints.GetTargetDiffernce

            End If

            ' The P/L panel is shown when either a loss or a gain percentage exists. The
            ' profitability panel needs both.
            PanelPLMain.Visibility = UIHelper.ToVisibilityCollasped(Tower.PricePoints.HasPCTLoss OrElse
                                                 Tower.PricePoints.HasPCTGain)

            Try

                ProfitabilityPanel.Visibility = UIHelper.ToVisibilityCollasped(Tower.PricePoints.HasPCTLoss AndAlso
                                                 Tower.PricePoints.HasPCTGain)


                If ProfitabilityPanel.Visibility = Windows.Visibility.Visible Then

                    sProfit_Loss_Format = "{0}% - ${1}"

                    ' Each line shows a win-rate percentage and the MarketMath.Profitability
                    ' result for the computed profit and loss, multiplied by 10 and rounded to two
                    ' places. The third label shows the 25 percent case.
                    Profitability75.Content = String.Format(sProfit_Loss_Format,
                                                       75, FormatNumber(Math.Round(Math.Abs(MarketMath.Profitability(75, Profit, Loss) * 10), 2), 2))

                    Profitability50.Content = String.Format(sProfit_Loss_Format,
                                                      50, FormatNumber(Math.Round(Math.Abs(MarketMath.Profitability(50, Profit, Loss) * 10), 2), 2))

                    Profitability30.Content = String.Format(sProfit_Loss_Format,
                                                      25, FormatNumber(Math.Round(Math.Abs(MarketMath.Profitability(25, Profit, Loss) * 10), 2), 2))


                    ' Green for a positive result; zero or negative is red.
                    Profitability75.Foreground = New SolidColorBrush(If(MarketMath.Profitability(75, Profit, Loss) > 0, Colors.Green, Colors.Red))
                    Profitability50.Foreground = New SolidColorBrush(If(MarketMath.Profitability(50, Profit, Loss) > 0, Colors.Green, Colors.Red))
                    Profitability30.Foreground = New SolidColorBrush(If(MarketMath.Profitability(25, Profit, Loss) > 0, Colors.Green, Colors.Red))

                End If

            Catch ex As Exception
                ProfitabilityPanel.Visibility = Windows.Visibility.Collapsed
            End Try

            ' The model is handed to the tower even when only some of its fields were filled.
            Tower.UpdatePL(PLModel)

        Catch ex As Exception
        End Try

        bisUpdatingProfitLoss = False

    End Sub

    ''' <summary>
    ''' Before every tower update, the current increment, precision and scale are pushed into it.
    ''' </summary>
    Private Sub UpdateTriggerBasePrice() Handles Tower.BeforeUpdate
        HandleIncrementRangeChanged()
    End Sub

    ''' <summary>
    ''' The tower fills what is left of the root after the 48-pixel header and the grid view.
    ''' </summary>
    Private Sub QuoteView2_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles QuoteView2.SizeChanged
        Try
            Tower.Height = Math.Abs(LayoutRoot.ActualHeight - (48 + QuoteView2.ActualHeight))
        Catch
        End Try
    End Sub

    Private Sub Tower_Loaded(sender As Object, e As RoutedEventArgs) Handles Tower.Loaded
        Tower.Update()
    End Sub


    Private Sub Quantity_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles Quantity.TextChanged
        HandleQuantityNumberChange()
    End Sub

    ''' <summary>
    ''' During form loading nothing happens. While SetConditionIndicator copies a selected point's
    ''' quantity into the box, the change is not pushed back to the points, but P/L is still
    ''' refreshed. Non-numeric text is ignored.
    ''' </summary>
    Private Sub HandleQuantityNumberChange()
        If bisFormLoading Then Exit Sub

        If Not bisFormIsLoading Then
            If IsNumeric(Quantity.Text) Then
                Tower.PricePoints.UpdateQuantity(Quantity.Text, SyncOrderInformation.IsChecked)
                NotifyFormIsChanged()
            End If
        End If

        HandleProfitLoss()

    End Sub

    Private Sub Tower_OnPriceSelection(A As PriceTowerPricePoint) Handles Tower.OnPriceSelection

        HandleProfitLoss()

        NotifyFormIsChanged()
    End Sub

    ''' <summary>
    ''' A new action can change the quantity caption from shares to lots and back.
    ''' </summary>
    Private Sub OrderAction_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles OrderAction.SelectionChanged
        NotifyFormIsChanged()
        ChangeSharesCaption()
    End Sub

    Private Sub Tower_OnTriggerChanged() Handles Tower.OnTriggerChanged, Tower.OnTrailValueChanged
        NotifyFormIsChanged()
    End Sub

    Private Sub AlertSelector1_SelectionChanged() Handles AlertSelector1.SelectionChanged
        NotifyFormIsChanged()
    End Sub

    Private Sub NumericIncrementRange_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles NumericIncrementRange.ValueChanged
        HandleIncrementRangePrecisionChanged()
    End Sub

    Private Sub NumericPrecision_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles NumericPrecision.ValueChanged
        HandleIncrementRangePrecisionChanged()
        RaiseEvent OnAccuracyChanged(NumericPrecision.Value)
    End Sub

    Private Sub NumericScaleRange_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles NumericScaleRange.ValueChanged
        HandleIncrementRangePrecisionChanged()
    End Sub

    ''' <summary>
    ''' Reading returns a newly built Order. Assigning hands the value to LoadLayout, so it must be
    ''' a layout element; Nothing is ignored.
    ''' </summary>
    Public Property DataFormItem As Object Implements IDataForm.DataFormItem
        Get
            Return Order
        End Get
        Set(value As Object)
            If value IsNot Nothing Then LoadLayout(value)
        End Set
    End Property

    ''' <summary>
    ''' Strategies under the "Cancel" key become cancel conditions of the order; every other key
    ''' adds normal conditions.
    ''' </summary>
    Private Sub AttachStrategies(A As Order, B As String, C As MarketCondition, D As Boolean)
        Const xSubStratgeyID = "Cancel"

        Select Case B
            Case xSubStratgeyID
                A.CancelConditions.Add(C)
            Case Else
                A.Conditions.Add(C)
        End Select

    End Sub

    ''' <summary>
    ''' Uses False for the flag that is passed down to the four-argument overload.
    ''' </summary>
    Private Sub AttachStrategies(A As Order, B As String)
        AttachStrategies(A, B, False)
    End Sub

    ''' <summary>
    ''' Does nothing when the key is absent or its strategy is Nothing. A root system strategy is
    ''' attached one item at a time, while any other strategy is attached as a whole. In both cases
    ''' the result of Copy is attached, not the stored instance. Exceptions are swallowed.
    ''' </summary>
    Private Sub AttachStrategies(A As Order, B As String, C As Boolean)
        Try
            If Conditions.ContainsKey(B) AndAlso Conditions(B).Strategy IsNot Nothing Then
                Dim MC As MarketCondition

                If Conditions(B).Strategy.IsRootSystemType = True Then
                    For Each i In Conditions(B).Strategy.Items
                        MC = i.Copy
                        AttachStrategies(A, B, MC, C)
                    Next
                Else
                    MC = Conditions(B).Strategy.Copy
                    AttachStrategies(A, B, MC, C)
                End If

                MC = Nothing
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Each key returned by the dialog first drops its old entry. It is re-added only when the
    ''' returned strategy has conditions, so clearing a strategy in the dialog removes its key.
    ''' "Cancel" strategies are grouped with OR, and all others with AND.
    ''' </summary>
    Private Sub ConditionSelector1_OnLoadConditionsBackIn(ByVal m As Dictionary(Of String, MarketConditionSettingReference)) Handles ConditionSelector1.OnLoadConditionsBackIn
        For Each i In m
            If Conditions.ContainsKey(i.Key) Then Conditions.Remove(i.Key)

            If i.Value.Strategy IsNot Nothing Then
                If i.Value.Strategy.HasConditions Then
                    Select Case i.Key
                        Case "Cancel"
                            i.Value.Strategy.GroupType = MarketCondition.EnumGroupType.OR
                        Case Else
                            i.Value.Strategy.GroupType = MarketCondition.EnumGroupType.AND
                    End Select

                    If Conditions.ContainsKey(i.Key) Then
                        Conditions(i.Key) = i.Value.Copy
                    Else
                        Conditions.Add(i.Key, i.Value.Copy)
                    End If
                End If
            End If
        Next

        ConditionSelector1.SetConditionIndicator(Conditions)
        SetConditionIndicator()
        NotifyFormIsChanged()
    End Sub

    Private Sub Tower_OnFormChanged() Handles Tower.OnFormChanged
        NotifyFormIsChanged()
    End Sub

    ''' <summary>
    ''' Returns at most two entries: the selected point's strategy key mapped to its title, and
    ''' "Cancel" mapped to itself. These are the keys the condition dialog may edit.
    ''' </summary>
    Private Function GetStratgeySubLevelStaticKeys() As Dictionary(Of String, String)
        Dim grp As New Dictionary(Of String, String)
        Dim s As String() = "Entry,Target,Stop,Cancel".Split(",")

        If SelectedPoint IsNot Nothing Then
            Dim Buffer = SelectedPoint
            grp.Add(PriceTowerPricePoint.GetStratgeyKeyID(Buffer), Buffer.Title)
        End If

        grp.Add(s(3), s(3))
        Return grp
    End Function

    ''' <summary>
    ''' With no point selected, this sets the ByRef flag to True and tells the user to select a leg
    ''' first.
    ''' </summary>
    Private Sub SelectPricePointWarning(ByRef C As Boolean) Handles ConditionSelector1.OnBeforeSetConditions
        If SelectedPoint Is Nothing Then
            C = True
            MessageBox.Show("Please select or double click an order leg to apply strategies.")
        End If
    End Sub

    ''' <summary>
    ''' Adds a placeholder reference with no strategy for each editable key that is missing, then
    ''' copies each entry into the dialog's dictionary. If a key already exists there, Add throws
    ''' and the catch skips it, so the dialog's own entry wins.
    ''' </summary>
    Private Sub MergeStrategyKeyDuplicates(M As Dictionary(Of String, MarketConditionSettingReference)) Handles ConditionSelector1.OnSetConditions

        Dim s = GetStratgeySubLevelStaticKeys()

        For Each i In s

            If Not Conditions.Keys.Contains(i.Key) Then
                Conditions.Add(i.Key, New MarketConditionSettingReference(i.Key, i.Value, Nothing))
            End If

        Next

        For Each i In s
            Try
                M.Add(i.Key, If(Conditions(i.Key) Is Nothing, Nothing, Conditions(i.Key).Copy))
            Catch ex As Exception

            End Try
        Next

    End Sub


    ''' <summary>
    ''' The accounts stack is collapsed in LoadMe and becomes visible only once a selector is added.
    ''' </summary>
    Public Sub AddAccountSelector(ByVal a As AccountSelector)
        With StackAccounts
            .Visibility = Windows.Visibility.Visible
            .Children.Add(a)
        End With
    End Sub

    ''' <summary>
    ''' Same as the account selector: the routing stack becomes visible only when a combo box is
    ''' added.
    ''' </summary>
    Public Sub AddRouting(ByVal a As ComboBox)
        With StackRouting
            .Visibility = Windows.Visibility.Visible
            .Children.Add(a)
        End With
    End Sub


    ''' <summary>
    ''' Supplies the bound symbol as the dialog subtitle. If it cannot be read, the value stays as
    ''' the caller passed it.
    ''' </summary>
    Private Sub GetQuoteSymbol(ByRef value As String) Handles ConditionSelector1.OnSetFormSubTitle
        Try
            value = QuoteEntry1.QuoteView.BindedQuote.symbol
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Only UserCondition legs are changed: they take the custom trigger and become MarketOnClose
    ''' with zero stop and limit prices.
    ''' </summary>
    Private Sub AttachTrailPrice(A As Order, B As PriceTowerTrailingOptions)

        If B.TriggerType = OrderBase.EnumTriggerType.UserCondition Then

            With A
                .CustomTrigger = B.CustomTrigger
                .priceType = OrderBase.EnumPriceType.MarketOnClose
                .stopPrice = 0
                .limitPrice = 0
            End With

        End If
    End Sub

    ''' <summary>
    ''' Example: with a Buy-type action, the entry leg gets its entry form and the stop and target
    ''' legs get its exit form.
    ''' </summary>
    Private Function GetOrderAction(ByVal A As OrderBase.EnumOrderPointType, ByVal B As OrderBase.enumOrderAction) As OrderBase.enumOrderAction
        Select Case A
            Case OrderBase.EnumOrderPointType.Entry
                Return OrderBase.GetEntryActionType(B)
            Case Else
                Return OrderBase.GetExitActionType(B)
        End Select
    End Function


    ''' <summary>
    ''' Entry legs start as Limit; StopDropDown and every other group start as Stop. AddPriceGroup
    ''' may overwrite this for the leg's trigger type.
    ''' </summary>
    Private Function GetPriceType(ByVal A As OrderBase.EnumOrderPointType) As OrderBase.EnumPriceType
        Select Case A
            Case OrderBase.EnumOrderPointType.StopDropDown
                Return OrderBase.EnumPriceType.Stop
            Case OrderBase.EnumOrderPointType.Entry
                Return OrderBase.EnumPriceType.Limit
            Case Else
                Return OrderBase.EnumPriceType.Stop
        End Select
    End Function

    ''' <summary>
    ''' Entry, Target and StopDropDown map to themselves; any other group becomes None.
    ''' </summary>
    Private Function GetOrderPointType(ByVal A As OrderBase.EnumOrderPointType) As OrderBase.EnumOrderPointType

        Select Case A
            Case OrderBase.EnumOrderPointType.StopDropDown
                Return OrderBase.EnumOrderPointType.StopDropDown
            Case OrderBase.EnumOrderPointType.Target
                Return OrderBase.EnumOrderPointType.Target
            Case OrderBase.EnumOrderPointType.Entry
                Return OrderBase.EnumOrderPointType.Entry
            Case Else
                Return OrderBase.EnumOrderPointType.None
        End Select
    End Function


    ''' <summary>
    ''' Returns the point's price unchanged; the order argument is not read.
    ''' </summary>
    Private Function GetPriceOffsetLast(A As PriceTowerPricePoint, Order As Order) As Single
        Return A.Price
    End Function


    Private Function HasSecondaries() As Boolean
        Return Tower.PricePoints.HasAnySecondaryOrderLeg
    End Function

    Private Function HasSecondaries(ByVal A As PriceTowerPricePoint) As Boolean
        Return Tower.PricePoints.HasSecondaryOrderLeg(A)
    End Function

    Private Function HasSecondaries(ByVal A As OrderBase.EnumOrderPointType) As Boolean
        Return Tower.PricePoints.HasSecondaryOrderLeg(A)
    End Function

    ''' <summary>
    ''' Entry legs, and any leg that has child points, are Primary; leaves are LinkedLeg.
    ''' </summary>
    Private Function GetOrderType(ByVal A As PriceTowerPricePoint) As OrderBase.EnumOrderType
        Select Case A.PriceGroup
            Case OrderBase.EnumOrderPointType.Entry
                Return OrderBase.EnumOrderType.Primary
            Case Else
                If A.HasOrders Then
                    Return OrderBase.EnumOrderType.Primary
                Else
                    Return OrderBase.EnumOrderType.LinkedLeg
                End If

        End Select

    End Function

    ''' <summary>
    ''' When the tower has secondary legs and C is one of them, B goes under the first Target child
    ''' of A if there is one. In every other case B is added directly to A. The plain And evaluates
    ''' both HasSecondaries calls.
    ''' </summary>
    Private Sub AddSecondaryLeg(A As Order, B As Order, C As PriceTowerPricePoint)
        If Me.HasSecondaries And HasSecondaries(C) Then
            If (From o In A.Orders Where o.OrderPointType = OrderBase.EnumOrderPointType.Target).Count > 0 Then
                Call (From o In A.Orders Where o.OrderPointType = OrderBase.EnumOrderPointType.Target).First.Orders.Add(B)
            Else
                A.Add(B)
            End If
        Else
            A.Add(B)
        End If
    End Sub

#Region "TiedComboBox"

    Private _SelectedPoint As PriceTowerPricePoint

    ''' <summary>
    ''' Setting the selected point also refreshes the condition indicator and copies the point's
    ''' quantity and link settings into the form controls.
    ''' </summary>
    Friend Property SelectedPoint As PriceTowerPricePoint
        Get
            Return _SelectedPoint
        End Get
        Set(value As PriceTowerPricePoint)
            _SelectedPoint = value
            SetConditionIndicator()
        End Set
    End Property

    ''' <summary>
    ''' Selecting a point makes it current. Unselecting clears the selection only when the
    ''' unselected point is the one currently selected, compared by reference.
    ''' </summary>
    Private Sub HandleSelectFirstAvaliablePoint(A As BracketOrderPricePoint) Handles Tower.OnSelectionChanged
        If A.Selected Then
            SelectedPoint = A.Point
        Else
            If SelectedPoint Is A.Point Then
                SelectedPoint = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' True only while SetConditionIndicator fills controls from the selected point. SetLinks and
    ''' HandleQuantityNumberChange check it so those control changes are not written back.
    ''' </summary>
    Private bisFormIsLoading As Boolean

    ''' <summary>
    ''' Clears the indicator, then loads the selected point's sync flag, quantity and link flag into
    ''' the controls. It marks the point as having strategies only when its stored strategy has
    ''' enabled conditions. With no selection, only the indicator is cleared.
    ''' </summary>
    Private Sub SetConditionIndicator()
        bisFormIsLoading = True
        Try
            ConditionSelector1.ClearIndicator()

            If SelectedPoint IsNot Nothing Then
                SyncOrderInformation.IsChecked = SelectedPoint.SyncOrderInformation
                Quantity.Text = SelectedPoint.orderedQuantity
                LinkTarget.IsChecked = SelectedPoint.Trail.Linked

                Dim s As String = PriceTowerPricePoint.GetStratgeyKeyID(SelectedPoint)

                If Conditions.ContainsKey(s) Then

                    Dim ord = Conditions(s).Strategy

                    ConditionSelector1.SetConditionIndicator(ord)

                    If ord Is Nothing Then
                        SelectedPoint.StratgeiesExist = False
                    Else
                        SelectedPoint.StratgeiesExist = ord.HasEnabledConditions
                    End If
                Else
                    SelectedPoint.StratgeiesExist = False
                End If
            End If

        Catch
        End Try

        bisFormIsLoading = False
    End Sub

#End Region

    Private Sub SyncOrderInformation_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles SyncOrderInformation.Checked
        SetLinks()
    End Sub

    Private Sub SyncOrderInformation_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles SyncOrderInformation.Unchecked
        SetLinks()
    End Sub

    Private Sub LinkTarget_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles LinkTarget.Click
        SetLinks()
    End Sub


    ''' <summary>
    ''' Writes the sync and link checkboxes back into the selected point. It does nothing with no
    ''' selection or while the controls are being filled from the point.
    ''' </summary>
    Private Sub SetLinks()
        If bisFormIsLoading Then Exit Sub

        If SelectedPoint Is Nothing Then
            Exit Sub
        End If

        With SelectedPoint
            .SyncOrderInformation = SyncOrderInformation.IsChecked
            .Trail.Linked = LinkTarget.IsChecked
        End With
    End Sub


    ''' <summary>
    ''' A newly registered point that needs form data copies it from the first global point that has
    ''' a quantity. If its quantity is still 0, it takes the form's quantity box when that box is
    ''' numeric. Its price title is refreshed in every case.
    ''' </summary>
    Private Sub SyncWithGlobalQuantity(A As BracketOrderPricePoint) Handles Tower.OnPointRegistered
        If A.Point.RequiresFormDatSync Then
            A.Point.SyncFromGlobal(Tower.PricePoints.GetFirstGlobalPointWithQuantity)

            If A.Point.orderedQuantity = 0 Then

                If IsNumeric(Quantity.Text) Then
                    A.Point.orderedQuantity = Quantity.Text
                End If

            End If

        End If
        A.UpdatePriceTitle()
    End Sub

    ''' <summary>
    ''' Money mode shows "Money"; otherwise the caption is the shares or lots title for the selected
    ''' action, and the sync checkbox reads "Sync" plus the same word.
    ''' </summary>
    Private Sub ChangeSharesCaption()
        If OrderAction.SelectedItem Is Nothing Then Exit Sub
        Try
            Dim Cap = If(ConvertFromMoneyToShares.IsChecked, "Money", OrderBase.GetSharesLotsTitle(DirectCast(OrderAction.SelectedItem, ComboBoxItem).Tag))
            LabelOrderQuantity.Content = Cap
            SyncOrderInformation.Content = "Sync " & Cap

        Catch
        End Try
    End Sub

#Region "LoadandSave"

    Private Sub Tower_OnPriceChanged() Handles Tower.OnPriceChanged
        HandleProfitLoss()
    End Sub

    ''' <summary>
    ''' The selection is cleared when it is the point being removed, matched by GUID. The point's
    ''' stored strategy is dropped so no orphaned conditions stay in the dictionary.
    ''' </summary>
    Private Sub RemoveConditonFromCollection(A As BracketOrderPricePoint) Handles Tower.OnBeforeRemove
        If SelectedPoint IsNot Nothing Then
            If SelectedPoint.ItemGUID = A.Point.ItemGUID Then
                SelectedPoint = Nothing
            End If
        End If

        If A Is Nothing Then Exit Sub

        Dim keyID = PriceTowerPricePoint.GetStratgeyKeyID(A.Point)

        If Conditions.ContainsKey(keyID) Then
            Conditions.Remove(keyID)
        End If

    End Sub

    ''' <summary>
    ''' Both unselect-all events clear the selection, which also clears the condition indicator.
    ''' </summary>
    Private Sub Tower_OnBeforeUnSelectAll() Handles Tower.OnBeforeUnSelectAll
        SelectedPoint = Nothing
    End Sub

    Private Sub Tower_OnUnSelectAll() Handles Tower.OnUnSelectAll
        SelectedPoint = Nothing
    End Sub

    ''' <summary>
    ''' Pushes the Conditions dictionary into the price points so they reflect which legs have
    ''' strategies.
    ''' </summary>
    Private Sub SyncAllConditionsWithPricePoints()
        Tower.PricePoints.SyncWithConditions(Conditions)
    End Sub

#End Region

    ''' <summary>
    ''' Copy puts this form on the clipboard. Paste loads only an element whose name matches this
    ''' type's full name, which is the root name Save writes, so data from other forms is ignored.
    ''' Paste errors are swallowed.
    ''' </summary>
    Private Sub ImportExport1_OnToolButtonClick(e As ImportExportMinButtonBar.ButtonTypes) Handles ImportExport1.OnToolButtonClick
        Select Case e
            Case ImportExportMinButtonBar.ButtonTypes.Export
                MasterHolder.GetMaster.Applications.IO.ExportWithOptions(Me)

            Case ImportExportMinButtonBar.ButtonTypes.Import

                If MasterHolder.GetMaster.Applications.IO.Import(Me, "BracketedOrder") Then
                    MessageBox.Show("Import Complete!")
                End If

            Case ImportExportMinButtonBar.ButtonTypes.Copy
                Helpers.ClipboardHelper.SetText(Me)

            Case ImportExportMinButtonBar.ButtonTypes.Paste

                Try
                    Dim item_json = garleDor.Core.IOApplication.LoadFromTextToElement(Helpers.ClipboardHelper.GetClipboardItem.Data)
                    If item_json Is Nothing Then Exit Sub
                    If item_json.Name.LocalName = Me.GetType.FullName Then
                        Load(item_json)
                    End If
                Catch ex As Exception
                End Try

        End Select
    End Sub


    ''' <summary>
    ''' The root element is named after this type's full name, which is what Paste checks for.
    ''' </summary>
    Public Function Save() As System.Xml.Linq.XElement Implements ISaveLoad.Save
        Dim element As XElement = SuperSubBaseAbstract.CreateNewByName(Me.GetType.FullName)
        SaveLayout(element)
        Return element
    End Function

    Public Sub Load(e As System.Xml.Linq.XElement) Implements ISaveLoad.Load
        LoadLayout(e)
    End Sub

    ''' <summary>
    ''' Clears the tower and starts a new empty symbol-selector setting.
    ''' </summary>
    Public Sub NewForm() Implements INewOrderForm.NewForm
        Tower.ClearFormData()
        SymbolSelectorSetting = New SymbolSelectorSetting
    End Sub

    ''' <summary>
    ''' Double-clicking a leg opens the condition dialog.
    ''' </summary>
    Private Sub ConditionPicker1_OnClick(A As BracketOrderPricePoint) Handles Tower.OnDoubleClick
        ConditionSelector1.OpenDialog()
    End Sub

#Region "SymbolSelector"


    ''' <summary>
    ''' Nothing while the symbol selector is disabled. The Order getter and SaveLayout both skip it
    ''' in that case.
    ''' </summary>
    Private SymbolSelectorSetting As SymbolSelectorSetting

    ''' <summary>
    ''' When enabled, a copy of the setting is kept, and the direct quote's symbol is applied to the
    ''' header if the setting asks for it. When disabled, the setting becomes Nothing. Either way
    ''' the form reports a change.
    ''' </summary>
    Private Sub SymbolSelector_OnSelectionChanged(Setting As SymbolSelectorSetting) Handles QuoteEntry1.OnSymbolSelectorSettingChanged

        If Setting.Enabled Then
            SymbolSelectorSetting = New SymbolSelectorSetting
            SymbolSelectorSetting.CopyFrom(Setting)
            If SymbolSelectorSetting.ApplySymbolDirectly Then
                QuoteEntry1.Quote = New Quote(Setting.DirectQuote.symbol)
            End If

        Else
            SymbolSelectorSetting = New SymbolSelectorSetting
            SymbolSelectorSetting.Enabled = False
            SymbolSelectorSetting = Nothing
        End If

        NotifyFormIsChanged()
    End Sub

    ''' <summary>
    ''' Before the selector dialog is configured, it is filled from the stored setting, if one
    ''' exists.
    ''' </summary>
    Private Sub SymbolSelector_OnGetForm(SymbolSelector As SymbolSelectorSetting) Handles QuoteEntry1.OnBeforeSymbolSelectorSettingConfigure
        If SymbolSelectorSetting Is Nothing Then Exit Sub
        SymbolSelector.CopyFrom(SymbolSelectorSetting)
    End Sub

#End Region

    ''' <summary>
    ''' The order of these filters matters: SaveExport treats index 0 as the layout and index 1 as
    ''' the built Order.
    ''' </summary>
    Public Function GetExportFilters() As List(Of DialogFilter) Implements IExport.GetExportFilters
        Dim f As New List(Of DialogFilter)
        f.Add(New DialogFilter("*.ids_BracketedOrder", "garleDor Bracketed Order"))
        f.Add(New DialogFilter("*.ids_Order", "garleDor Order"))
        Return f
    End Function

    ''' <summary>
    ''' Index 0 saves the layout from Save, index 1 saves a newly built Order, and any other index
    ''' returns False without saving.
    ''' </summary>
    Public Function SaveExport(Index As Integer, path As String, f As List(Of DialogFilter)) As Boolean Implements IExport.SaveExport
        Select Case Index
            Case 0
                Return MasterHolder.GetMaster.Applications.IO.SaveDirect(Save, path)
            Case 1
                Return MasterHolder.GetMaster.Applications.IO.SaveDirect(Order, path)
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Uses the pooled quote for the header's symbol as the price source.
    ''' </summary>
    Private Function ConvertValueToShares(Value As Integer) As Integer
        Dim q = MasterHolder.GetMaster.Applications.Data.GetQuoteOrAdd(QuoteEntry1.Quote.symbol)
        Return ConvertValueToShares(Value, q)
    End Function


    ''' <summary>
    ''' With money mode off, the value is returned unchanged, so 500 stays 500. In money mode it is
    ''' converted from an amount to a quantity, rounding down. With no last trade it becomes 0.
    ''' </summary>
    Private Function ConvertValueToShares(Value As Integer, ByVal q As Quote) As Integer
        If ConvertFromMoneyToShares.IsChecked Then
            If q.lastTrade > 0 Then
                Value = MarketMath.ConvertShares(q, Value, MarketMath.EnumShareConversionType.ValueToQuantity, MarketMath.EnumShareConversionTypeRoundingDirection.RoundDown, 0)
            Else
                Value = 0
            End If
        End If
        Return Value
    End Function

    ''' <summary>
    ''' Leg quantities are copied from the points without conversion. This records on each leg
    ''' whether its quantity is a money amount.
    ''' </summary>
    Private Sub ConvertValueToShares(A As Order)
        If ConvertFromMoneyToShares.IsChecked Then
            A.ShareConversionType = MarketMath.EnumShareConversionType.ValueToQuantity
        Else
            A.ShareConversionType = MarketMath.EnumShareConversionType.None
        End If
    End Sub


    ''' <summary>
    ''' Toggling money mode changes the quantity caption and how quantities feed the P/L figures.
    ''' </summary>
    Private Sub ConvertFromMoneyToShares_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ConvertFromMoneyToShares.Click
        ChangeSharesCaption()
        HandleProfitLoss()
    End Sub

End Class
