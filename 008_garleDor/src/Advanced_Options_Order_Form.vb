' Provides a WPF order-entry panel for multi-leg option strategies. Picking a strategy in
' OptionStrategySelector1 builds one OptionOrderLine per leg in StackOrder, and all the lines
' share one OptionOrderLineManager. A quote added through the QuoteView2 strip is copied into
' SelectedQuote and passed to every line. The Order property reads the price type, term, prices,
' leg orders, the "Order"/"Cancel" condition sets in _Conditions and the alert settings, and
' builds one parent order from them. A single leg with no children is reduced to a plain order.
' Changing the price type reloads the term list and raises OnFormChange.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports garleDor.Interfaces

Public NotInheritable Class Advanced_Options_Order_Form
    Implements ICreateOrders, ILayout, INewOrderForm, IQuote, ISubscribe, IDisposable

    ''' <summary>
    ''' While True, IChangedForm returns without raising OnFormChange.
    ''' </summary>
    Private bWasLoading As Boolean
    ''' <summary>
    ''' Fired when a form value has been changed by the user.
    ''' </summary>
    Public Event OnFormChange()

    ''' <summary>
    ''' These have to do with utilizing Itemsstorage
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shadows Property ItemGUID As String Implements Interfaces.ISubscribe.ItemGUID

    ''' <summary>
    ''' Quote Symbol Lookup
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents QuoteEntry1 As New QuoteEntry
    ''' <summary>
    ''' Watch-list grid used as the quote picker. Its OnBeforeAddQuote and OnAddQuoteComplete events
    ''' set SelectedQuote and pass the quote to the legs.
    ''' </summary>
    Private WithEvents QuoteView2 As New WatchListView

    ''' <summary>
    ''' Order Application
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents OrderApp As Core.OrderApplication

    ''' <summary>
    ''' Order conditions
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents ConditionSelector1 As New ConditionSelector


    ''' <summary>
    ''' Private Variable to dispose this module
    ''' </summary>
    ''' <remarks></remarks>
    Private bIsDisposed As Boolean

    ''' <summary>
    ''' Filled in place through CopyFrom rather than replaced, so the Order getter and
    ''' setup_strategy_info always read the latest pick. Order returns an empty order while this
    ''' quote is not valid.
    ''' </summary>
    Private SelectedQuote As New Abstracts.Quote


    Public Sub New()
        InitializeComponent()

        ' Runs after InitializeComponent because it adds children to panels that
        ' InitializeComponent creates.
        Setup()

    End Sub


    ''' <summary>
    ''' Does the release work once. bIsDisposed is set even when disposing is False, so any later
    ''' call does nothing.
    ''' </summary>
    Protected Sub Dispose(disposing As Boolean)
        If Not bIsDisposed Then
            If disposing Then
                _Conditions.Clear()
                PanelConditions.Children.Clear()
                If ConditionSelector1 IsNot Nothing Then
                    ConditionSelector1.Dispose()
                    ConditionSelector1 = Nothing
                End If
                OrderApp = Nothing
                ' ClearStrategy detaches OnOrderChanged from each leg line and disposes it before
                ' StackOrder is emptied.
                ClearStrategy()
                orderManager = Nothing
                StackQuoteEntry.Children.Clear()
                StackOrder.Children.Clear()
                OptionStrategySelector1.Dispose()
                QuoteEntry1.Dispose()
                QuoteView2.Dispose()
            End If
        End If
        bIsDisposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Tells the runtime not to run a finalizer for this instance once it has been disposed.
        GC.SuppressFinalize(Me)
    End Sub


    ''' <summary>
    ''' Setup the order form
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Setup()

        ' Assigning the WithEvents field attaches OnOptionConfigurationSaved to this
        ' OrderApplication.
        OrderApp = MasterHolder.GetMaster.Applications.Order

        StackQuoteEntry.Orientation = Orientation.Horizontal
        StackQuoteEntry.Children.Add(QuoteEntry1)
        Me.StackQuoteEntry.Children.Add(QuoteView2)



        ' QuoteEntry1 stays hidden with its lookup turned off. It still holds the value behind the
        ' Quote property.
        With QuoteEntry1
            .AutoSetupSymbolLookUp = False
            .ShowRemoveButton = Visibility.Collapsed
            .AddButton = Visibility.Collapsed
            .LabelText = "Global Symbol"
            .Visibility = Visibility.Collapsed

        End With

        ' QuoteView2 is set up as a one-row strip 64 pixels tall. Hit testing is off on the grid
        ' so rows can't be clicked, and only the header's Add button is shown.
        With Me.QuoteView2

            ' Column keys and widths match by position, so the two lists must keep the same order.
            ' For example, the third key "dirLast" gets width 22.
            .SetColumns(GetDefaultColumns)
            .SetColumnWidth(GetDefaultColumnWidths)

            .ShowGridHeader = DataGridHeadersVisibility.Column
            .SHowHeaderControls = True
            .Height = 64
            .VerticalAlignment = Windows.VerticalAlignment.Bottom

            .DataGrid1.IsHitTestVisible = False

            .SymbolLinkHeader.ShowAddbutton = True
            .SymbolLinkHeader.ShowRemovebutton = False
            .SymbolLinkHeader.LinkDropVisibility = Visibility.Hidden

            .SymbolLinkHeader.ConfigureVisibility = Visibility.Hidden
            .SymbolLinkHeader.ShowSymbolLookUp = False

            .SymbolLinkHeader.ShowBackgroundGraphic = False
            .SymbolLinkHeader.AutoSetupSymbolLookUp = False

        End With


        ' Starts in option-leg mode; setup_strategy_info later switches to single-option mode when
        ' fewer than two lines render. LoadTerm must come after LoadPriceType because it filters
        ' terms by the selected price type.
        LoadPriceType(Provider.ProviderBase.EnumPriceTypesMode.enum_PriceTypeMode_OptionLeg)
        LoadTerm()

        With Me.ConditionSelector1
            .MinWidth = 80

        End With

        PanelConditions.Children.Add(ConditionSelector1)

    End Sub


    ''' <summary>
    ''' Widths in the same order as the eight keys from GetDefaultColumns.
    ''' </summary>
    Function GetDefaultColumnWidths() As List(Of Integer)

        Dim lCol = New List(Of Integer)
        With lCol
            .Add(50)
            .Add(80)
            .Add(22)
            .Add(50)
            .Add(50)
            .Add(50)
            .Add(50)
            .Add(50)

        End With

        Return lCol
    End Function

    Function GetDefaultColumns() As List(Of String)


        Dim lCol = New List(Of String)
        With lCol
            .Add("symbol")
            .Add("companyName")
            .Add("dirLast")
            .Add("bid")
            .Add("lastTrade")
            .Add("Change")
            .Add("ask")
            .Add("totalVolume")
        End With

        Return lCol
    End Function


    ''' <summary>
    ''' LoadLayout utilizes client persistency and storage between sessions.
    ''' This is mandated by Interfaces.ILayout
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub LoadLayout(e As System.Xml.Linq.XElement) Implements Interfaces.ILayout.LoadLayout
        ' Finds the element stored under this class's name; when there is none, the method returns
        ' and leaves the form unchanged.
        Dim lt = Abstracts.SuperSubBaseAbstract.GetLoadByKey(e, "Advanced_Options_Order_Form")
        If lt Is Nothing Then
            Exit Sub
        End If


    End Sub

    ''' <summary>
    ''' SaveLayout utilizes client persistency and storage between sessions.
    ''' This is mandated by Interfaces.ILayout
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub SaveLayout(e As System.Xml.Linq.XElement) Implements Interfaces.ILayout.SaveLayout
        Dim l = Abstracts.SuperSubBaseAbstract.CreateNewXElement(Me)

    End Sub


    ''' <summary>
    ''' The getter returns whatever QuoteEntry1 holds, so the quote seen by callers is the one
    ''' accepted by the setter's checks.
    ''' </summary>
    Public Shadows Property Quote As Abstracts.Quote Implements Interfaces.IQuote.Quote
        Get
            Return Me.QuoteEntry1.Quote
        End Get
        Set(value As Abstracts.Quote)
            ' A null value becomes a new empty Quote so the checks below can run on it.
            If value Is Nothing Then
                value = New Abstracts.Quote
            End If
            ' A quote that can't be ordered is ignored, and the current quote stays.
            If Not value.CanOrder() Then
                Exit Property
            End If

            ' An option quote is replaced by a quote of its underlier, so QuoteEntry1 holds the
            ' underlying symbol.
            If value.IsOption Then
                value = New Abstracts.Quote(value.optionUnderlier)
            End If

            ' This calls the getter. When QuoteEntry1 has no quote yet, the value is stored
            ' without the same-symbol check.
            If Quote Is Nothing Then
                Me.QuoteEntry1.Quote = value
                Exit Property
            End If

            ' Skips storing when the value matches the current quote, so the same symbol is not
            ' set twice.
            If value.IsTheSame(Me.QuoteEntry1.Quote) Then
                Exit Property
            End If

            QuoteEntry1.Quote = value

        End Set
    End Property

    ''' <summary>
    ''' To allow control of Quote property
    ''' </summary>
    ''' <param name="A"></param>
    ''' <remarks></remarks>
    Private Sub Quote_Changed(A As Abstracts.Quote) Handles QuoteEntry1.OnSymbolChange
        ' Each symbol change in QuoteEntry1 is shown in QuoteView2.
        UpdateQuoteView(A)
    End Sub

    Private Sub UpdateQuoteView(A As Abstracts.Quote)

        Me.QuoteView2.AddQuote(A)
        Me.QuoteView2.UpdateLayout()

    End Sub

    Private Sub NotifyGlobalQuoteChange(A As Abstracts.Quote)

        'NewFlow. Notify each order line we got a new quote change.
        For Each o As OptionOrderLine In Me.StackOrder.Children
            o.NotifyGlobalQuoteChange(A)
        Next

    End Sub


    ''' <summary>
    '''Convert all our option objects to order class
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shadows Property Order As Abstracts.Order Implements Interfaces.ICreateOrders.Order

        Get
            ' Without a valid SelectedQuote, callers get a default empty order rather than one
            ' with no symbol.
            If Not SelectedQuote.IsValid Then
                Return New Abstracts.Order
            End If

            Dim r As New Abstracts.Order

            ' With no term selected the term is 0; otherwise the item's Tag is cast to
            ' EnumOrderTerm.
            If Term.SelectedItem Is Nothing Then
                r.orderTerm = 0
            Else
                r.orderTerm = CType(CType(Term.SelectedItem, ComboBoxItem).Tag, Abstracts.OrderBase.EnumOrderTerm)
            End If

            If PriceType.SelectedItem Is Nothing Then
                r.priceType = 0
            Else

                r.priceType = CType(CType(PriceType.SelectedItem, ComboBoxItem).Tag, Abstracts.OrderBase.EnumPriceType)
            End If
            With r
                ' Session, routing, group type and order type are fixed values; the form offers no
                ' control for them.
                .marketSession = Abstracts.OrderBase.EnumMarketSession.enum_MarketSession_CollarTime

                .routingDestination = Abstracts.OrderBase.EnumRoutingDestination.enum_Routing_AgentToTradeAsAgent

                .groupOrderType = Abstracts.OrderBase.EnumGroupOrderType.enum_GroupOrderType_PrimaryGroupRoot
                .orderType = Abstracts.OrderBase.EnumOrderType.enum_ORDER_Option_Contract
            End With

            ' Leg orders are added before the Sync calls and before the single-leg check below
            ' reads r.Orders.
            CopyFromQuoteAdditions(r)

            r.SyncTerms()
            r.SyncPriceType()
            r.SyncRouting()
            r.SyncGroupType()
            Try
                Try


                    With r

                        ' The parent takes SelectedQuote's minimal saved state, but its symbol is
                        ' the underlier.
                        .Quote.Load(SelectedQuote.SaveMinimum)
                        .symbol = SelectedQuote.optionUnderlier
                        ' The limit price is reset to 0 and replaced only by numeric text. For
                        ' example, "1.25" gives 1.25 and "abc" leaves 0. Any conversion error is
                        ' ignored.
                        .limitPrice = 0

                        Try
                            If LimitPrice.Text <> Nothing Then
                                If IsNumeric(LimitPrice.Text) Then
                                    .limitPrice = LimitPrice.Text

                                End If

                            End If
                        Catch
                        End Try


                        Try
                            If LimitStopPrice.Text <> Nothing Then
                                If IsNumeric(LimitStopPrice.Text) Then
                                    ' The stop price has no reset, so text that isn't numeric
                                    ' leaves stopPrice as the new order had it.
                                    .stopPrice = LimitStopPrice.Text

                                End If
                            End If
                        Catch
                        End Try


                        ' EntryQuantity copies orderedQuantity, which is not set here.
                        .EntryQuantity = .orderedQuantity
                    End With

                Catch ex As Exception
                    ' A failure in this inner block returns the partly built r. A failure in the
                    ' later steps returns an empty order instead.
                    Return r
                End Try

                ' The parent is then retyped as an option-manage root with orderAction 0 and
                ' IgnoreAssociatedOrderNumber set.
                r.orderAction = 0 'Mod
                r.orderType = Abstracts.OrderBase.EnumOrderType.enum_ORDER_Option_Manage
                r.groupOrderType = Abstracts.OrderBase.EnumGroupOrderType.enum_GroupOrderType_PrimaryGroupRoot
                r.IgnoreAssociatedOrderNumber = True

                ''quick fix for manual option order
                If r.Orders.Count = 1 Then
                    ' A single leg with no children of its own replaces the parent. A copy of that
                    ' leg takes the parent's session, routing, limit and stop, and loses its group
                    ' type. Option_Manage becomes Market_Contract and Option_Spread_Contract
                    ' becomes Limit_Contract.
                    If (r.Orders(0).HasOrders = False) Then
                        Dim lOrder = New Abstracts.Order
                        lOrder.CopyFrom(r.Orders(0))
                        With lOrder
                            .marketSession = r.marketSession
                            .routingDestination = r.routingDestination
                            .limitPrice = r.limitPrice
                            .stopPrice = r.stopPrice

                            .groupOrderType = Abstracts.OrderBase.EnumGroupOrderType.none
                            If lOrder.orderType = Abstracts.OrderBase.EnumOrderType.enum_ORDER_Option_Manage Then
                                lOrder.orderType = Abstracts.OrderBase.EnumOrderType.enum_ORDER_Market_Contract
                            End If
                            If lOrder.orderType = Abstracts.OrderBase.EnumOrderType.enum_ORDER_Option_Spread_Contract Then
                                lOrder.orderType = Abstracts.OrderBase.EnumOrderType.enum_ORDER_Limit_Contract
                            End If

                        End With

                        ' r now points to the flat order, so conditions, alerts, rules and the
                        ' timestamp below apply to it instead of the parent.
                        r = New Abstracts.Order
                        r.CopyFrom(lOrder)
                    End If
                End If


                ' Copies the "Order" set and then the "Cancel" set from _Conditions; a key not
                ' present is skipped.
                AddConditions(r, "Order")
                AddConditions(r, "Cancel")

                r.AlertTarget = AlertSelector1.AlertTarget.AlertTarget
                r.AlertSound = AlertSelector1.AlertTarget.AlertSound


                ' ApplyRules runs after conditions and alerts are attached. The origin and
                ' timestamp are set last.
                r.ApplyRules()


                ''For new flow

                r.OrderOrigin = Abstracts.OrderBase.EnumOrderOrigin.Final
                r.TimeStamp()

            Catch ex As Exception
                ' An order that could not be completed is not returned; an empty order is returned instead.
                Return New Abstracts.Order
            End Try

            Return r
        End Get
        Set(value As Abstracts.Order)
            '' still unsure how this works.
            ''each call occurs when a order type is passed into the class.
            '' basically we might need to wire this so that it translates

        End Set
    End Property


    ''' <summary>
    ''' Add condititions based on the key request which corresponds to part of a orderform.
    ''' </summary>
    ''' <param name="A"></param>
    ''' <param name="B"></param>
    ''' <param name="C"></param>
    ''' <remarks></remarks>
    Private Sub AddConditions(A As Abstracts.Order, B As String, C As Abstracts.MarketCondition)

        ' "Cancel" goes to CancelConditions; every other key, including "Order", goes to
        ' Conditions.
        Select Case B
            Case "Cancel"
                A.CancelConditions.Add(C)
            Case Else
                A.Conditions.Add(C)
        End Select

    End Sub

    ''' <summary>
    ''' Copy the conditions from our list to the order object.
    ''' It will copy the condition setting rather then add it.
    ''' </summary>
    ''' <param name="A"></param>
    ''' <param name="B"></param>
    ''' <remarks></remarks>
    Private Sub AddConditions(A As Abstracts.Order, B As String)

        ' Any error is swallowed, so a failing condition leaves the order without the remaining
        ' conditions of that key.
        Try

            If Not _Conditions.ContainsKey(B) Then
                Exit Sub
            End If


            ' For a root system strategy, each child condition is copied and added on its own.
            ' Otherwise the whole strategy is added as one copied condition.
            If _Conditions(B).Strategy.IsRootSystemType Then
                For Each mConditon In _Conditions(B).Strategy.Items
                    AddConditions(A, B, mConditon.Copy)
                Next

            Else
                AddConditions(A, B, _Conditions(B).Strategy.Copy)
            End If

        Catch
        End Try

    End Sub


    Private Sub OptionStrategySelector1_OnItemSelected(A As Abstracts.OptionConfiguration) Handles OptionStrategySelector1.OnItemSelected
        ' Each selection rebuilds all leg lines for the chosen configuration.
        setup_strategy_info(A)
    End Sub

    Private Sub OptionStrategySelector1_OnLoadComplete() Handles OptionStrategySelector1.OnLoadComplete

        ' Selects the first strategy once the selector has loaded its list.
        OptionStrategySelector1.SelectFirstItem()
    End Sub

    ''' <summary>
    ''' GUID of the configuration now shown. OnOptionConfigurationSaved compares a saved
    ''' configuration against it.
    ''' </summary>
    Dim LastGUID As String

    ''' <summary>
    ''' One manager shared by every OptionOrderLine that RenderLEg creates.
    ''' </summary>
    Private orderManager As New Abstracts.OptionOrderLineManager

    Private Sub setup_strategy_info(A As Abstracts.OptionConfiguration)


        LastGUID = A.ItemGUID

        If A.HasIcon Then

            ' Icon_Image is a string turned into an ImageSource by ImageSourceConverter; the
            ' conversion runs only when HasIcon is True.
            Me.optionInfo_Icon.Source = New ImageSourceConverter().ConvertFromString(A.Icon_Image)
        End If

        Me.optionInfo_Icon.Visibility = UIHelper.ToVisibilityCollasped(A.HasIcon)
        optionInfo_Description.Visibility = UIHelper.ToVisibilityCollasped(A.HasDescription)
        Me.optionInfo_Description.Text = A.Description
        Me.optionInfo_Title.Text = A.Title
        Me.optionInfo_StrategySummary.Text = A.StrategySummary

        ' Legs must be built first, because the price-type choice below counts the lines in
        ' StackOrder.
        InstantiateStrategy(A)


        ' Fewer than two lines loads the single-option price types and the label "Limit"; two or
        ' more load leg mode and "Price". For example, one leg with Replicate_Count 3 renders
        ' three lines and uses leg mode.
        If Me.StackOrder.Children.Count < 2 Then
            LoadPriceType(Provider.ProviderBase.EnumPriceTypesMode.enum_PriceTypeMode_DefaultSingleOption)
            Me.LabelLimitPrice.Content = "Limit"
        Else
            LoadPriceType(Provider.ProviderBase.EnumPriceTypesMode.enum_PriceTypeMode_OptionLeg)
            Me.LabelLimitPrice.Content = "Price"
        End If


        ' New lines receive the current quote right away, so a strategy change doesn't wait for
        ' another quote pick.
        If SelectedQuote.IsValid Then
            NotifyGlobalQuoteChange(SelectedQuote)
        End If


        ' The label text is always set; the row is 28 high when HasWarning is True and 0
        ' otherwise, which hides it.
        LabelWarning.Content = "Warning!!! " & A.Warning
        If A.HasWarning Then
            RowWarning.Height = New GridLength(28)

        Else
            Me.RowWarning.Height = New GridLength(0)

        End If


    End Sub
    ''' <summary>
    ''' Stock legs render before option legs, so StackOrder, and the order built by
    ''' CopyFromQuoteAdditions, list stock legs first. Items of any other ConditionGroup are not
    ''' rendered.
    ''' </summary>
    Private Sub InstantiateStrategy(A As Abstracts.OptionConfiguration)

        ClearStrategy()


        A.UpdateDisplayForLegs()
        For Each lLegs As Abstracts.OptionConfigurationLegBase In A.Items.Where(Function(t As Abstracts.OptionConfigurationLegBase) t.ConditionGroup = Abstracts.OptionConfigurationBase.EnumOptionConfigurationType.enum_OptionConfiguration_Stock_Leg).ToList
            If lLegs.Replicate_Order_Leg Then
                RenderMultiLEgs(lLegs)
            Else
                RenderLEg(lLegs)

            End If
        Next


        For Each lLegs As Abstracts.OptionConfigurationLegBase In A.Items.Where(Function(t As Abstracts.OptionConfigurationLegBase) t.ConditionGroup = Abstracts.OptionConfigurationBase.EnumOptionConfigurationType.enum_OptionConfiguration_Option_Leg).ToList
            If lLegs.Replicate_Order_Leg Then

                RenderMultiLEgs(lLegs)
            Else
                RenderLEg(lLegs)

            End If
        Next

    End Sub


    Private Sub RenderMultiLEgs(A As Abstracts.OptionConfigurationLegBase)

        ' Replicate_Count below 1 still renders once. For example, 0 gives one line and 3 gives
        ' three lines of the same leg.
        For mDup = 1 To Math.Max(A.Replicate_Count, 1)
            RenderLEg(A)
        Next


    End Sub
    Private Sub RenderLEg(A As Abstracts.OptionConfigurationLegBase)
        ' Each line shares orderManager. The handler attached here is removed in ClearStrategy.
        Dim lm As New OptionOrderLine With {.Manager = orderManager}
        lm.Setup(A)
        AddHandler lm.OnOrderChanged, AddressOf OnOrderChanged
        StackOrder.Children.Add(lm)
    End Sub
    Private Sub ClearStrategy()
        ' Handlers are removed and each line is disposed before the panel is cleared.
        For Each ol As OptionOrderLine In StackOrder.Children
            RemoveHandler ol.OnOrderChanged, AddressOf OnOrderChanged
            ol.Dispose()
        Next
        StackOrder.Children.Clear()

    End Sub
    Private Sub OnOrderChanged(A As OptionOrderLine)
    End Sub
    Private Sub CopyFromQuoteAdditions(ByVal A As Abstracts.Order)
        ' Each line's order is added through Copy, in the lines' display order.
        For Each lm As OptionOrderLine In StackOrder.Children
            A.Add(lm.Order.Copy)
        Next
    End Sub

    ''' <summary>
    ''' Clears the price types, refills them from the provider for mode e and selects the first one.
    ''' An error from that selection is ignored.
    ''' </summary>
    Friend Sub LoadPriceType(ByVal e As Provider.ProviderBase.EnumPriceTypesMode)
        Me.PriceType.Items.Clear()

        Dim l = MasterHolder.GetMaster.PrimaryProvider.GetListOfOrderPriceTypes(e)

        For Each mVal In l
            Me.PriceType.Items.Add(UIHelper.GetListItemByEnum(mVal))
        Next

        Try
            Me.PriceType.SelectedIndex = 0
        Catch
        End Try

        l.Clear()
        l = Nothing
    End Sub
    ''' <summary>
    ''' Lists only the terms that GetTermsPerPriceType allows for the selected price type, skipping
    ''' none; with no selection, price type none is used.
    ''' </summary>
    Friend Sub LoadTerm()
        Dim p As Abstracts.OrderBase.EnumPriceType = Abstracts.OrderBase.EnumPriceType.none
        Dim t As Abstracts.OrderBase.EnumOrderTerm

        If Not PriceType.SelectedItem Is Nothing Then
            p = CType(Me.PriceType.SelectedItem.tag, Abstracts.OrderBase.EnumPriceType)
        End If

        Me.Term.Items.Clear()

        For Each lfi In UIHelper.GetEnumerator(Abstracts.OrderBase.EnumOrderTerm.none.GetType)

            ' Each enum field name is parsed back to its EnumOrderTerm value before the
            ' allowed-terms check.
            t = CType(System.Enum.Parse(t.GetType, lfi.Name), Abstracts.OrderBase.EnumOrderTerm)
            If Abstracts.Order.GetTermsPerPriceType(p).Contains(t) Then
                If t = Abstracts.OrderBase.EnumOrderTerm.none Then
                    Continue For
                Else
                    Me.Term.Items.Add(UIHelper.GetListItemByEnum(t))
                End If
            End If
        Next

        Try
            Me.Term.SelectedIndex = 0
        Catch
        End Try

    End Sub


    ''' <summary>
    ''' When the saved configuration is the one shown, the user is asked before it replaces the
    ''' selector entry and the legs are rebuilt. Any other save only reloads the strategy list.
    ''' </summary>
    Private Sub OnOptionConfigurationSaved(A As Abstracts.OptionConfiguration) Handles OrderApp.OnOptionConfigurationSaved

        If A.ItemGUID = LastGUID Then

            If MessageBox.Show("Options form was updated. Do you want to import this form?", "Form Changed", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                OptionStrategySelector1.ReplaceOptionConfiguration(A)

                setup_strategy_info(A)
            End If

        Else
            OptionStrategySelector1.LoadStratgies()
        End If


    End Sub

    Private Sub PriceType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles PriceType.SelectionChanged
        ' Runs only after the control has loaded, so price types set during Setup don't change
        ' panels or raise OnFormChange.
        If Me.IsLoaded Then

            Try
                If PriceType.SelectedIndex > -1 Then
                    Dim lMode = CType(PriceType.SelectedItem.tag, Abstracts.OrderBase.EnumPriceType)


                    ' The limit panel shows for five price types and the stop panel for two.
                    ' MarketOrLimitOnCloseStop is in both lists, so it shows both panels.
                    Me.PanelLimitPrice.Visibility = UIHelper.ToVisibilityCollasped(
                        lMode = Abstracts.OrderBase.EnumPriceType.enum_PriceType_LimitOrMarket OrElse
                        lMode = Abstracts.OrderBase.EnumPriceType.enum_PriceType_MarketOrLimitOnCloseStop OrElse
                        lMode = Abstracts.OrderBase.EnumPriceType.enum_PriceType_BasisPoint OrElse
                        lMode = Abstracts.OrderBase.EnumPriceType.enum_PriceType_Orders OrElse
                        lMode = Abstracts.OrderBase.EnumPriceType.enum_PriceType_Net)


                    Me.PanelStopPrice.Visibility = UIHelper.ToVisibilityCollasped(lMode = Abstracts.OrderBase.EnumPriceType.enum_PriceType_MarketOnCloseStop OrElse lMode = Abstracts.OrderBase.EnumPriceType.enum_PriceType_MarketOrLimitOnCloseStop)
                    Me.PanelPriceOffsets.Visibility = UIHelper.ToVisibilityCollasped(Abstracts.OrderBase.IsVariablePriceType(lMode))
                End If
            Catch ex As Exception

            End Try

            ' The term list is reloaded even when the visibility update failed, because the
            ' allowed terms depend on the new price type.
            LoadTerm()
            UpdateForm()
        End If

    End Sub

    Private Sub UpdateForm()
        ' Reading Me.Order builds a full order through the getter just to check CanAllowAllOrNone.
        ' AON shows only when the provider also supports all-or-none orders.
        Me.AON.Visibility = UIHelper.ToVisibilityCollasped(Me.Order.CanAllowAllOrNone And MasterHolder.GetMaster.PrimaryProvider.SupportsAONOrders)
        IChangedForm()

    End Sub

    Friend Sub IChangedForm()
        If bWasLoading Then Exit Sub
        RaiseEvent OnFormChange()
    End Sub

    ''' <summary>
    ''' Fired when the order quote has changed because of external events such as checking the order
    ''' by the application.
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <remarks></remarks>
    Public Event OnQuoteChanged As Interfaces.IQuote.OnQuoteChangedEventHandler Implements IQuote.OnQuoteChanged


    ''' <summary>
    ''' Condition sets keyed "Order" or "Cancel", read by AddConditions when the Order getter runs.
    ''' </summary>
    Private _Conditions As New Generic.Dictionary(Of String, Abstracts.MarketConditionSettingReference)
    ''' <summary>
    ''' Replaces _Conditions with copies of the entries that have a strategy holding conditions.
    ''' "Cancel" sets get group type Condition; all other keys get None.
    ''' </summary>
    Private Sub ImportConditions(A As Dictionary(Of String, Abstracts.MarketConditionSettingReference)) Handles ConditionSelector1.OnLoadConditionsBackIn
        ConditionSelector1.ClearIndicator()
        _Conditions.Clear()

        For Each mCondit In A

            If mCondit.Value.Strategy Is Nothing Then
            ElseIf mCondit.Value.Strategy.HasConditions Then
                Select Case mCondit.Key
                    Case "Cancel"
                        mCondit.Value.Strategy.GroupType = Abstracts.MarketCondition.EnumGroupType.Condition


                    Case Else
                        mCondit.Value.Strategy.GroupType = Abstracts.MarketCondition.EnumGroupType.None
                End Select
                _Conditions.Add(mCondit.Key, mCondit.Value.Copy)

            End If


        Next


        ConditionSelector1.SetConditionIndicator(_Conditions)

    End Sub

    ''' <summary>
    ''' First adds an empty placeholder for any missing "Order" or "Cancel" key, then adds copies of
    ''' both to A. A must not already hold either key, because Dictionary.Add throws on duplicates.
    ''' </summary>
    Private Sub LoadConditions(A As Dictionary(Of String, Abstracts.MarketConditionSettingReference)) Handles ConditionSelector1.OnSetConditions


        For Each mKey In "Order,Cancel".Split(CChar(","))

            If Not _Conditions.Keys.Contains(mKey) Then
                _Conditions.Add(mKey, New Abstracts.MarketConditionSettingReference(mKey, mKey, Nothing))
            End If

        Next



        For Each mKey In "Order,Cancel".Split(CChar(","))
            ' The ?. operator gives Nothing instead of throwing when the stored reference is
            ' Nothing.
            A.Add(mKey, CType(_Conditions.Item(mKey)?.Copy, Abstracts.MarketConditionSettingReference))

        Next

    End Sub

    Private Sub Advanced_Options_Order_Form_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded


    End Sub
    Private Sub GlobalQuoteChanged(A As Abstracts.Quote) Handles QuoteView2.OnAddQuoteComplete
        ' Each quote added to QuoteView2 goes to every leg line.
        NotifyGlobalQuoteChange(A)
    End Sub
    Private Sub OptionOrderSelected(A As Abstracts.Quote) Handles QuoteView2.OnBeforeAddQuote
        ' The view is cleared before each add so it holds one quote, and SelectedQuote takes that
        ' quote's values in place.
        Me.QuoteView2.ClearAllQuotes()

        SelectedQuote.CopyFrom(A)


    End Sub

    Public Sub NewForm() Implements Interfaces.INewOrderForm.NewForm

    End Sub


End Class
