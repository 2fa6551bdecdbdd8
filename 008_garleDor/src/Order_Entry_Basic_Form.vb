' A WPF entry form that turns its controls into an order. SetupForm fills the action, price type
' and term combos, hosts the quote header and condition selector, and applies DisplayMode. Each
' read of Order builds a new order from the current controls. ModifyOrder can supply an existing
' order as the base for that build. Field handlers rebuild dependent lists and call IChangedForm,
' which raises OnFormChanged unless _DoNotFiretEvents is set. LoadLayout and SaveLayout round-trip
' the order, the "Order"/"Cancel" condition settings and the symbol selector through XML.
Imports System.Reflection
Imports System.Xml.Linq
Imports garleDor.Abstracts
Imports garleDor.Interfaces
Imports IndexChangedEventArgs = System.Windows.Controls.SelectionChangedEventArgs
Imports garleDor.Provider

Partial Public NotInheritable Class Order_Entry_Basic_Form
    Inherits UserControl
    Implements IQuote, IModifyOrder, ICreateOrders, IFormDataChanged, INewOrderForm, ILayout, IDisposable
    Public Event OnFormChanged() Implements IFormDataChanged.OnFormChanged
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.SetupForm()


    End Sub
    ''' <summary>
    ''' Reads the Tag of the selected item, so it expects a selection to exist; with none, the
    ''' DirectCast yields Nothing and reading Tag throws.
    ''' </summary>
    Friend Shared Function GetRoutingID(ByVal c As ComboBox) As OrderBase.EnumRoutingDestination
        Dim se As ComboBoxItem = DirectCast(c.SelectedItem, ComboBoxItem)
        Return CInt(se.Tag)
    End Function
    Friend Shared Sub SetRoutingID(ByVal c As ComboBox, ByVal e As OrderBase.EnumRoutingDestination)
        UIHelper.SetComboIndex(c, CInt(e))
    End Sub
    ''' <summary>
    ''' Fills a routing combo with one item per destination (Tag = the value GetRoutingID reads)
    ''' and selects Auto. Backtest is left out: only the back-test window routes there, in code.
    ''' </summary>
    Friend Shared Sub LoadRouting(ByVal c As ComboBox)
        c.Items.Clear()
        For Each d As OrderBase.EnumRoutingDestination In [Enum].GetValues(GetType(OrderBase.EnumRoutingDestination))
            ' Enum names are shown with underscores turned into spaces, while Tag keeps the
            ' integer value.
            If d <> OrderBase.EnumRoutingDestination.Backtest Then c.Items.Add(New ComboBoxItem With {.Content = d.ToString.Replace("_", " "), .Tag = CInt(d)})
        Next
        SetRoutingID(c, OrderBase.EnumRoutingDestination.Auto)
    End Sub
    ''' <summary>
    ''' Shows or hides the send-to-single-click button, whose click raises OnSendToSingleClick.
    ''' </summary>
    Public Property SingleClick As Visibility
        Get
            Return btnSTSC.Visibility
        End Get
        Set(ByVal value As Visibility)
            btnSTSC.Visibility = value
        End Set
    End Property
    Friend Sub IChangedForm()
        If _DoNotFiretEvents Then Return
        RaiseEvent OnFormChanged()
    End Sub

    ''' <summary>
    ''' Picks the Normal or Condition/Conditional lists in LoadOrderActionTypes and LoadPriceType.
    ''' SetupForm reads it while it is still at this default, so a later change applies only when
    ''' OnLoadConditionsBackIn or the loaders run again.
    ''' </summary>
    Public Property DisplayMode As enumDisplayMode = enumDisplayMode.Order_Form

    Public Enum enumDisplayMode
        Order_Form = 1
        Robot_Order = 2
    End Enum

    Friend Event OnSendToSingleClick(e As Order)

    Private WithEvents QuoteHeader As New Order_Quote_Header

    Private WithEvents ConditionSelector1 As New ConditionSelector

    ''' <summary>
    ''' Order_Form needs no change. Robot_Order hides the conditions, single-click and term panels
    ''' and reloads the price types and order actions from the conditional lists.
    ''' </summary>
    Private Sub OnLoadConditionsBackIn() Handles ConditionSelector1.OnLoadConditionsBackIn
        Select Case DisplayMode


            Case enumDisplayMode.Order_Form

            Case enumDisplayMode.Robot_Order
                PanelConditions.Visibility = Visibility.Collapsed
                PanelSTSC.Visibility = Visibility.Collapsed
                PanelTerm.Visibility = Visibility.Collapsed


                LoadPriceType()
                ' Emptying the combo first stops LoadOrderActionTypes from returning early because
                ' its first entry still matches.
                OrderAction.Items.Clear()
                LoadOrderActionTypes(True)

        End Select


    End Sub

    ''' <summary>
    ''' The combos are filled before the quote header exists, so Quote is Nothing here and the stock
    ''' action list is loaded.
    ''' </summary>
    Private Sub SetupForm()
        LoadDrops()

        ConditionSelector1.MinWidth = 80
        PanelConditions.Children.Add(ConditionSelector1)

        UIHelper.MakeHitTestable(Me.LayoutRoot)

        Dim Qv As QuoteView = QuoteHeader.QuoteView


        ' The quote view is pinned to 48 units high with both automatic resizing flags off, so it
        ' fits the panel.
        Qv.DisplayMode = QuoteView.EnumDisplayMode.Big_OrderView
        Qv.Margin = New Thickness(20, 0, 0, 0)
        Qv.Height = 48
        Qv.DynamicallyAdjustSize = False
        Qv.DynamicallyAdjustHeightSize = False

        QuoteHeader.Height = 48

        Me.PanelSymbolInfo.Children.Add(QuoteHeader)

        ' Runs last so the display-mode handling sees the combos that LoadDrops just filled.
        Me.OnLoadConditionsBackIn()
    End Sub


    Public Property Quote As Quote Implements interfaces.IQuote.Quote
        Get
            Return Me.QuoteHeader.Quote
        End Get
        Set(ByVal Value As Quote)
            ' A quote whose CanOrder is False is ignored and the header keeps its previous quote.
            ' A Nothing value throws here, since CanOrder is read from it.
            If Not Value.CanOrder Then Return
            QuoteHeader.Quote = Value
        End Set
    End Property

#Region "Loading Form"

    Friend Sub LoadOrderActionTypes()
        LoadOrderActionTypes(False)
    End Sub
    ''' <summary>
    ''' Uses the stock action list unless the current quote is an option. If the combo's first Tag
    ''' already equals the new list's first value, the items and the selection are left as they are.
    ''' Only the first entries are compared.
    ''' </summary>
    Friend Sub LoadOrderActionTypes(Reset As Boolean)
        If Reset Then OrderAction.Items.Clear()
        Dim oc As OrderBase.EnumOrderActionTypeCategory = If(DisplayMode = enumDisplayMode.Order_Form, OrderBase.EnumOrderActionTypeCategory.Normal, OrderBase.EnumOrderActionTypeCategory.Condition)

        Dim dt As IEnumerable(Of Integer) = OrderBase.GetStockOrderActionTypes(oc)
        If Quote IsNot Nothing Then
            If Quote.type = Abstracts.Quote.Enumtype.Option Then
                dt = OrderBase.GetOptionOrderActionTypes(oc)

            End If
        End If
        If OrderAction.Items.Count > 0 Then
            If DirectCast(OrderAction.Items(0), ComboBoxItem).Tag = dt.First Then Return
        End If
        OrderAction.Items.Clear()
        For Each e As OrderBase.enumOrderAction In dt
            OrderAction.Items.Add(UIHelper.GetListItemByEnum(e))
        Next
        dt = Nothing
    End Sub
    ''' <summary>
    ''' Builds 15 items: "+ 1.00" to "+ .01" at indexes 0–6, zero at index 7, and "- .01" to "-
    ''' 1.00" at indexes 8–14. Index 7 is therefore selected, for no offset.
    ''' </summary>
    Friend Sub LoadPriceOffsets()
        PriceOffsets.Items.Clear()
        Dim s() As String = "1.00,.75,.50,.25,.10,.05,.01".Split(CChar(","))

        Dim im As New ComboBoxItem

        For Each numb As String In s
            im = New ComboBoxItem
            im.Content = "+ " & numb
            im.Tag = CSng(numb)
            PriceOffsets.Items.Add(im)


        Next

        im = New ComboBoxItem
        im.Content = 0
        im.Tag = 0
        PriceOffsets.Items.Add(im)
        For Each numb As String In Enumerable.Reverse(s)
            im = New ComboBoxItem
            im.Content = "- " & numb
            ' Negative tags are Decimals rounded to 2 places, for example ".75" gives -0.75.
            ' Positive tags are Singles and zero is an Integer, and the Order getter converts all
            ' three with CSng.
            im.Tag = Math.Round((CDec(numb) * -1), 2)
            PriceOffsets.Items.Add(im)
        Next


        PriceOffsets.SelectedIndex = 7

        im = Nothing
        s = Nothing
    End Sub

    Friend Sub LoadPriceType()
        PriceType.Items.Clear()
        Dim pt As OrderBase.EnumPriceType
        Dim ptco As ProviderBase.EnumPriceTypesMode = If(DisplayMode = enumDisplayMode.Order_Form, ProviderBase.EnumPriceTypesMode.Normal, ProviderBase.EnumPriceTypesMode.Conditional)
        ' The primary provider decides which price types are offered for the current mode.
        Dim pts As List(Of OrderBase.EnumPriceType) = MasterHolder.GetMaster.PrimaryProvider.GetListOfOrderPriceTypes(ptco)
        For Each pt In pts
            PriceType.Items.Add(UIHelper.GetListItemByEnum(pt))
        Next
        pts.Clear()
        pts = Nothing
    End Sub

    ''' <summary>
    ''' Rebuilds Term from the enum's fields, keeping only those Order.GetTermsPerPriceType allows
    ''' for the selected price type (None when nothing is selected) and always dropping None.
    ''' </summary>
    Friend Sub LoadTerm()
        Dim tr As OrderBase.EnumOrderTerm = Nothing

        Dim pt As OrderBase.EnumPriceType = OrderBase.EnumPriceType.None

        If PriceType.SelectedItem IsNot Nothing Then
            pt = PriceType.SelectedItem.Tag
        End If

        Term.Items.Clear()


        Dim names As FieldInfo() = UIHelper.GetEnumerator(OrderBase.EnumOrderTerm.None.GetType)

        For Each t As FieldInfo In names

            ' tr starts as Nothing only to supply the enum type; each field name is parsed back
            ' into its value.
            tr = [Enum].Parse(tr.GetType, t.Name)

            If Abstracts.Order.GetTermsPerPriceType(pt).Contains(tr) = False Then Continue For
            If tr = OrderBase.EnumOrderTerm.None Then Continue For

            Term.Items.Add(UIHelper.GetListItemByEnum(tr))
        Next

        ' Any exception from selecting the first term is swallowed, so a load does not fail here.
        Try


            Term.SelectedIndex = 0
        Catch

        End Try
    End Sub


    ''' <summary>
    ''' At construction PriceType has no selection yet, so LoadTerm filters with None.
    ''' PriceType_SelectionChanged reloads the terms once a price type is chosen.
    ''' </summary>
    Friend Sub LoadDrops()
        LoadOrderActionTypes()
        LoadPriceType()
        LoadTerm()

    End Sub

#End Region


    ''' <summary>
    ''' Replaced on every read of Order. Being WithEvents, its OnQuoteChange handler follows the
    ''' newest instance.
    ''' </summary>
    Private WithEvents _ORder As New Order
    ''' <summary>
    ''' Set by ModifyOrder when it gets a non-Nothing order; each build then starts from a copy of
    ''' _InheritedOrder.
    ''' </summary>
    Private _ResetOrder As Boolean
    Private _InheritedOrder As OrderBase
    ''' <summary>
    ''' Keyed "Order" for entry conditions and "Cancel" for cancel conditions, as
    ''' AddConditionsToOrder and AddDefaultConditions use them.
    ''' </summary>
    Private _ConditionSettings As New Dictionary(Of String, MarketConditionSettingReference)
    Public Property Order As Order Implements interfaces.ICreateOrders.Order
        Get
            ' Every read builds a new order, so a value assigned through the setter is replaced on
            ' the next read.
            _ORder = New Order


            If _ResetOrder Then _ORder.CopyFrom(_InheritedOrder)
            Try

                Me._ORder.AlertTarget = AlertSelector1.AlertTarget.AlertTarget
                Me._ORder.AlertSound = AlertSelector1.AlertTarget.AlertSound

                _ORder.marketSession = OrderBase.EnumMarketSession.Regular
                ' An empty combo maps to the None member of the matching enum instead of throwing.
                If OrderAction.SelectedItem Is Nothing Then
                    _ORder.orderAction = OrderBase.enumOrderAction.None
                Else
                    _ORder.orderAction = CInt(CType(OrderAction.SelectedItem, ComboBoxItem).Tag)
                End If

                If Term.SelectedItem Is Nothing Then
                    _ORder.orderTerm = OrderBase.EnumOrderTerm.None
                Else
                    _ORder.orderTerm = CInt(CType(Term.SelectedItem, ComboBoxItem).Tag)
                End If

                If PriceType.SelectedItem Is Nothing Then
                    _ORder.priceType = OrderBase.EnumPriceType.None
                Else
                    _ORder.priceType = CInt(CType(PriceType.SelectedItem, ComboBoxItem).Tag)
                End If

                If PriceOffsets.SelectedItem IsNot Nothing Then
                    _ORder.VariablePriceOffset = CSng(CType(PriceOffsets.SelectedItem, ComboBoxItem).Tag)
                End If

                Try
                    With _ORder
                        .Quote.Load(QuoteHeader.Quote.SaveMinimum)
                        Dim d As Single 'To Be Reused
                        ' Text that does not parse as Single becomes 0, for example "abc" gives 0
                        ' and "10.5" gives 10.5.
                        .orderedQuantity = CSng(If(Single.TryParse(Quantity.Text, d), Quantity.Text, 0))
                        .limitPrice = CSng(If(Single.TryParse(LimitPrice.Text, d), LimitPrice.Text, 0))
                        .stopPrice = CSng(If(Single.TryParse(LimitStopPrice.Text, d), LimitStopPrice.Text, 0))

                        .allOrNone = AON.IsChecked
                    End With

                    AddConditionsToOrder(_ORder, "Order")
                    AddConditionsToOrder(_ORder, "Cancel")
                Catch ex As Exception
                    ' A failure while copying the quote, fields or conditions returns the partly
                    ' filled order, without the symbol selector, ApplyRules or TimeStamp.
                    Return _ORder
                End Try

                If _symbolselector IsNot Nothing AndAlso _symbolselector.HasSymbolsToProccess = True Then
                    _ORder.SymbolSelector.CopyFrom(_symbolselector)
                End If
                _ORder.ApplyRules()
                _ORder.TimeStamp()
            Catch ex As Exception
            End Try

            Return _ORder
        End Get
        Set(ByVal Value As Order)
            _ORder = Value
        End Set
    End Property
    ''' <summary>
    ''' "Cancel" goes to CancelConditions; any other key goes to the entry Conditions.
    ''' </summary>
    Private Sub AddConditionsToOrder(o As Order, key As String, condition As MarketCondition)
        Select Case key
            Case "Cancel"
                o.CancelConditions.Add(condition)
            Case Else
                o.Conditions.Add(condition)
        End Select
    End Sub
    ''' <summary>
    ''' A root-system strategy adds each child condition on its own; any other strategy is added as
    ''' one condition. Copies are added, so the order does not share instances with
    ''' _ConditionSettings. Exceptions are swallowed and nothing is added for that key.
    ''' </summary>
    Private Sub AddConditionsToOrder(o As Order, key As String)
        Try

            If _ConditionSettings.ContainsKey(key) Then
                If _ConditionSettings(key).Strategy.IsRootSystemType Then
                    For Each c As MarketCondition In _ConditionSettings(key).Strategy.Items
                        AddConditionsToOrder(o, key, DirectCast(c.Copy, MarketCondition))
                    Next
                Else
                    AddConditionsToOrder(o, key, DirectCast(_ConditionSettings(key).Strategy.Copy, MarketCondition))
                End If



            End If
        Catch ex As Exception
        End Try

    End Sub
    Public Sub ModifyOrder(ByVal c As Order) Implements IModifyOrder.ModifyOrder
        ' The order built by the form starts from c (its IDs, account and legs) and takes the
        ' form's fields over it.
        _InheritedOrder = c
        ' Passing Nothing clears the base order, so later builds start from a blank Order.
        _ResetOrder = c IsNot Nothing
        If c Is Nothing Then Exit Sub
        SetupFormBasedOnOrder(c)
        UIHelper.SetComboIndex(OrderAction, c.orderAction)
        UIHelper.SetComboIndex(PriceType, c.priceType)
        UIHelper.SetComboIndex(Term, c.orderTerm)
    End Sub
    ''' <summary>
    ''' Only Basic for Now
    ''' </summary>
    ''' <param name="o"></param>
    ''' <remarks></remarks>
    Friend Sub SetupFormBasedOnOrder(o As OrderBase)

        ' Goes through the Quote setter, so a quote that cannot be ordered leaves the header
        ' unchanged.
        Me.Quote = o.ConvertToQuote

        Me.LimitPrice.Text = o.limitPrice
        Me.LimitStopPrice.Text = o.stopPrice
        Me.Quantity.Text = o.orderedQuantity

    End Sub


#Region "FormbasedEvents"

    Private Sub OnQuoteTextBox_MouseDoubleClick(ByVal sender As Quote) Handles _ORder.OnQuoteChange
        With QuoteHeader
            .QuoteView.Visibility = Visibility.Visible
            .UpdateQuote(sender)
        End With

    End Sub

    ''' <summary>
    ''' Reads Order, which builds a whole new order, only to ask CanAllowAllOrNone. The AON box is
    ''' collapsed when it returns False.
    ''' </summary>
    Private Sub ValidatemAON()
        AON.Visibility = UIHelper.ToVisibilityCollasped(Order.CanAllowAllOrNone)
        IChangedForm()
    End Sub

    Private Sub PriceType_SelectionChanged(ByVal sender As Object, ByVal e As IndexChangedEventArgs) Handles PriceType.SelectionChanged

        Try


            ' With no selection, for example while the combo is being refilled, reading Tag
            ' throws. The catch then leaves the panels as they were.
            Dim pt As OrderBase.EnumPriceType = PriceType.SelectedItem.Tag
            ' StopLimit shows both price panels, Limit shows only the limit panel and Stop only
            ' the stop panel.
            PanelLimitPrice.Visibility = UIHelper.ToVisibilityCollasped(pt = OrderBase.EnumPriceType.Limit OrElse pt = OrderBase.EnumPriceType.StopLimit)
            PanelStopPrice.Visibility = UIHelper.ToVisibilityCollasped(pt = OrderBase.EnumPriceType.Stop OrElse pt = OrderBase.EnumPriceType.StopLimit)
            PanelPriceOffsets.Visibility = UIHelper.ToVisibilityCollasped(OrderBase.IsVariablePriceType(pt))
        Catch ex As Exception

        End Try

        ' Each price-type change resets the offset to zero and reloads the terms allowed for the
        ' new type.
        LoadPriceOffsets()
        LoadTerm()

        ValidatemAON()
    End Sub
    Private _DoNotFiretEvents As Boolean
    Private _Disposed As Boolean

    ''' <summary>
    ''' The _Disposed flag makes later calls do nothing. Setting the WithEvents fields to Nothing
    ''' also unhooks their handlers.
    ''' </summary>
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Me._Disposed Then
            Return
        End If
        If disposing Then 'release managed resources here
            Me.PanelConditions.Children.Clear()
            If PanelSymbolInfo IsNot Nothing Then PanelSymbolInfo.Children.Clear()
            If QuoteHeader IsNot Nothing Then
                QuoteHeader.Dispose()
                QuoteHeader = Nothing
            End If
            If ConditionSelector1 IsNot Nothing Then
                ConditionSelector1.Dispose()
                ConditionSelector1 = Nothing
            End If

        End If
        Me._Disposed = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


    Private Sub AON_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles AON.Checked

        AON.Tag = AON.IsChecked

    End Sub

    Private Sub Term_SelectionChanged(ByVal sender As Object, e As IndexChangedEventArgs) Handles Term.SelectionChanged
        ValidatemAON()
    End Sub

    Private Sub LimitPrice_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles LimitPrice.TextChanged
        ValidatemAON()
    End Sub

    Private Sub LimitStopPrice_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles LimitStopPrice.TextChanged
        ValidatemAON()
    End Sub

    Private Sub Quantity_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Quantity.LostFocus
        ValidatemAON()
    End Sub

    ''' <summary>
    ''' The new quote may switch between the stock and option action lists.
    ''' </summary>
    Private Sub QuoteHeader_OnQuoteChanged(q As Quote) Handles QuoteHeader.OnQuoteChanged
        LoadOrderActionTypes()
        IChangedForm()
    End Sub

    Private Sub btnSTSC_Click(sender As Object, e As RoutedEventArgs) Handles btnSTSC.Click
        ' Sends a newly built order, with the same content as a read of Order.
        RaiseEvent OnSendToSingleClick(Order)
    End Sub

    Public Event OnQuoteChanged(ByVal q As Quote) Implements IQuote.OnQuoteChanged

    ''' <summary>
    ''' Sets the quantity caption to the shares/lots title for the chosen action. Nothing happens
    ''' without a selection, and any exception is swallowed.
    ''' </summary>
    Private Sub LogicCall()

        If OrderAction.SelectedItem Is Nothing Then Return
        Try


            Dim Value As String = OrderBase.GetSharesLotsTitle(CType(CType(OrderAction.SelectedItem, ComboBoxItem).Tag, OrderBase.enumOrderAction))
            LabelQuantity.Content = Value
        Catch ex As Exception

        End Try
    End Sub

    Private Sub OrderAction_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles OrderAction.SelectionChanged
        IChangedForm()
        Call Me.LogicCall()
    End Sub

#End Region


    ''' <summary>
    ''' The order, conditions and symbol selector are read only when an "Order" element exists. The
    ''' quantity label is refreshed either way.
    ''' </summary>
    Sub LoadLayout(ByVal e As System.Xml.Linq.XElement) Implements ILayout.LoadLayout

        AlertSelector1.LoadLayout(e)


        ConditionSelector1.LoadLayout(e)
        Dim or1 As Order
        If e.Element("Order") IsNot Nothing Then
            ' The order is built from the first child node of the first "Order" element, which is
            ' the shape SaveLayout writes through SaveToByKey.
            or1 = New Order(CType(e.Elements("Order")(0).FirstNode, XElement))


            QuoteHeader.Quote = or1.Quote
            Quantity.Text = or1.orderedQuantity
            LimitPrice.Text = or1.limitPrice
            LimitStopPrice.Text = or1.stopPrice

            ' A combo is set only when the stored enum value is non-zero.
            If or1.orderAction Then UIHelper.SetComboIndex(OrderAction, or1.orderAction)
            If or1.priceType Then UIHelper.SetComboIndex(PriceType, or1.priceType)
            If or1.orderTerm Then UIHelper.SetComboIndex(Term, or1.orderTerm)

            ' The condition selector is cleared and loaded again after the order fields are set.
            ConditionSelector1.ClearIndicator()
            ConditionSelector1.LoadLayout(e)

            _ConditionSettings.Clear()

            If e IsNot Nothing Then
                If Not e.Element("Conditions") Is Nothing Then
                    With e.Element("Conditions")

                        For Each s As XElement In .Elements
                            ' Each child of "Conditions" becomes one setting keyed by its element
                            ' name. A repeated name throws from Dictionary.Add.
                            _ConditionSettings.Add(s.Name.LocalName, New MarketConditionSettingReference(CType(s.FirstNode, XElement)))
                        Next


                    End With

                    ConditionSelector1.SetConditionIndicator(_ConditionSettings)


                End If
            End If


            If CommonShared.KeyExist(e, "SymbolSelectorSetting") Then
                _symbolselector = New SymbolSelectorSetting
                _symbolselector.LoadByKey(e, "SymbolSelectorSetting")


            End If
            QuoteHeader.UpdateTestBoxVisualState(_symbolselector)
            or1 = Nothing
        End If
        LogicCall()
    End Sub
    ''' <summary>
    ''' Saves a newly built order under "Order". A "Conditions" element is added only if at least
    ''' one setting is not Nothing, and the symbol selector only when one is held.
    ''' </summary>
    Sub SaveLayout(ByVal e As System.Xml.Linq.XElement) Implements ILayout.SaveLayout
        AlertSelector1.SaveLayout(e)
        Order.SaveToByKey(e, "Order")


        If _ConditionSettings.Count > 0 Then
            Dim fh As Boolean

            Dim Value As XElement = SuperSubBaseAbstract.CreateNewByName("Conditions")

            For Each condition In _ConditionSettings
                If condition.Value Is Nothing Then Continue For

                condition.Value.SaveToByKey(Value, condition.Key)
                fh = True
            Next


            If fh Then
                Call e.Add(Value)
            End If
            Value = Nothing
        End If
        If _symbolselector IsNot Nothing Then
            _symbolselector.SaveToByKey(e, "SymbolSelectorSetting")

        End If

        Call ConditionSelector1.SaveLayout(e)


    End Sub

    ''' <summary>
    ''' Rebuilds _ConditionSettings from the given settings, skipping entries with no strategy or no
    ''' conditions. Cancel strategies are set to And_ grouping and all others to Or_. This grouping
    ''' is set on the caller's strategy before the copy is stored.
    ''' </summary>
    Private Sub AddConditions(settings As Dictionary(Of String, MarketConditionSettingReference))
        ConditionSelector1.ClearIndicator()
        _ConditionSettings.Clear()
        For Each sett In settings
            If sett.Value.Strategy Is Nothing Then Continue For
            If Not sett.Value.Strategy.HasConditions Then Continue For

            Select Case sett.Key
                Case "Cancel"
                    sett.Value.Strategy.GroupType = MarketCondition.EnumGroupType.And_
                Case Else
                    sett.Value.Strategy.GroupType = MarketCondition.EnumGroupType.Or_

            End Select
            _ConditionSettings.Add(sett.Key, sett.Value.Copy)
        Next
        ConditionSelector1.SetConditionIndicator(_ConditionSettings)


    End Sub
    ''' <summary>
    ''' Some Conditions are not optional and there spots would be left open even though its no show
    ''' </summary>
    ''' <param name="setting"></param>
    ''' <remarks></remarks>
    Private Sub AddDefaultConditions(setting As Dictionary(Of String, MarketConditionSettingReference)) Handles ConditionSelector1.OnSetConditions
        ' Adds placeholder "Order" and "Cancel" entries when missing, then gives the caller a copy
        ' of each. setting.Add throws if the caller's dictionary already holds either key.
        Dim conditionKeys As String() = "Order,Cancel".Split(","c)

        For Each m As String In conditionKeys
            If Not _ConditionSettings.Keys.Contains(m) Then
                _ConditionSettings.Add(m, New MarketConditionSettingReference(m, m, Nothing))

            End If

        Next

        For Each m As String In conditionKeys
            setting.Add(m, If(_ConditionSettings(m) Is Nothing, Nothing, _ConditionSettings(m).Copy))
        Next
    End Sub
    Sub NewForm() Implements INewOrderForm.NewForm


    End Sub
    ''' <summary>
    ''' Set by the quote header or by LoadLayout; it is copied into built orders only when
    ''' HasSymbolsToProccess is True.
    ''' </summary>
    Dim _symbolselector As SymbolSelectorSetting

    ''' <summary>
    ''' An enabled setting is kept as a private copy. With ApplySymbolDirectly, the header also gets
    ''' a new quote for DirectQuote's symbol. A disabled setting clears the stored one.
    ''' </summary>
    Private Sub ReceiveSymbolSelectorSetting(setting As SymbolSelectorSetting) Handles QuoteHeader.OnSymbolSelectorSettingChanged
        If setting.Enabled Then
            _symbolselector = New SymbolSelectorSetting
            _symbolselector.CopyFrom(setting)
            If _symbolselector.ApplySymbolDirectly Then
                QuoteHeader.Quote = New Quote(setting.DirectQuote.symbol)
            End If

        Else
            _symbolselector = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Fills the outgoing setting from the stored one, so configuration starts from the current
    ''' values.
    ''' </summary>
    Private Sub RaiseSymbolSelectorSetting(setting As SymbolSelectorSetting) Handles QuoteHeader.OnBeforeSymbolSelectorSettingConfigure
        If _symbolselector IsNot Nothing Then setting.CopyFrom(_symbolselector)
    End Sub

End Class
