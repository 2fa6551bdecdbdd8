' Builds one packaged group order from several sub-orders that the user edits one at a time. The
' sub-orders live in OrderPairs and are shown in DataGrid1 through myCVS. A single embedded
' OrderFormSelector edits whichever entry SelectedOrder matches by GUID; switching rows first
' writes the editor's order and layout back into the current entry, then loads the chosen entry's
' stored layout. ConditionSelector1 edits the package-wide "Order" and "Cancel" strategies kept in
' myCVS_Conditions. The Order property flushes the editor, combines every entry's order under
' fixed group settings and attaches copies of those strategies, while LoadLayout and SaveLayout
' round-trip the entries, conditions, symbol and selected GUID as XML.
Imports System.Collections.ObjectModel
Imports System.Windows.Media.Animation
Imports A
Imports garleDor.Abstracts
Imports garleDor.Interfaces
Imports garleDor.Library

Partial Public NotInheritable Class Packaged_Order_Form
    Implements ICreateOrders
    Implements ILayout
    Implements ISubscribe
    Implements IDisposable

    Public Event OnFormChange()
    Public Property ItemGUID As String Implements ISubscribe.ItemGUID

    Private WithEvents OrderApp As Core.OrderApplication

    ''' <summary>
    ''' Raises OnLoadConditionsBackIn and OnSetConditions, which are handled further down to
    ''' exchange strategies with myCVS_Conditions.
    ''' </summary>
    Private WithEvents ConditionSelector1 As New ConditionSelector
    ''' <summary>
    ''' One editor instance is reused for every entry; its content belongs to whichever entry
    ''' SelectedOrder currently matches.
    ''' </summary>
    Private WithEvents OrderForm As New OrderFormSelector

    ''' <summary>
    ''' Holds the entries of the package. Each entry's Key is matched by ItemGUID and converted with
    ''' ToOrder, and its Value keeps the XML layout last saved from OrderForm for that entry.
    ''' </summary>
    Private OrderPairs As New ObservableCollection(Of GD)

    Private myCVS As New CollectionViewSource
    ''' <summary>
    ''' Keyed "Order" and "Cancel" for strategies edited in ConditionSelector1; entries loaded from
    ''' XML may use other keys.
    ''' </summary>
    Private myCVS_Conditions As New Dictionary(Of String, garleDor.Abstracts.MarketConditionSettingReference)
    Private IsDisposed As Boolean
    ''' <summary>
    ''' Identifies the entry being edited by comparing Key.ItemGUID. It starts as a fresh instance
    ''' that matches no entry, so the first flush stores nothing.
    ''' </summary>
    Private Property SelectedOrder As New A.GD


    Private myQuote As New Quote

#Region "Form LifeCycle"

    ''' <summary>
    ''' LoadForm must run after InitializeComponent because it uses the named XAML controls
    ''' DataGrid1, StackOrder and PanelConditions.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        Me.InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        LoadForm()
    End Sub
    ''' <summary>
    ''' Releases the grid handler, bindings, child controls and collections. IsDisposed is set
    ''' afterwards in every case, so a second call does nothing.
    ''' </summary>
    Protected Sub Dispose(ByVal disposing As Boolean)
        If IsDisposed = False Then
            If disposing Then
                SelectedOrder = Nothing
                OrderPairs.Clear()

                ' Mirrors the AddHandler in LoadForm, so the grid no longer holds a delegate to
                ' this form.
                DataGrid1.RemoveHandler(DataGrid.MouseLeftButtonDownEvent, New System.Windows.Input.MouseButtonEventHandler(AddressOf DataGrid1_MouseLeftButtonDown))
                DataGrid1.ItemsSource = Nothing
                myCVS_Conditions.Clear()
                StackOrder.Children.Clear()


                If Not ConditionSelector1 Is Nothing Then
                    ConditionSelector1.Dispose()
                    ConditionSelector1 = Nothing
                End If

                myCVS.Source = Nothing
                OrderForm.Dispose()

                OrderApp = Nothing
                OrderForm = Nothing
                OrderPairs = Nothing
                myCVS = Nothing
            End If
        End If
        IsDisposed = True
    End Sub


    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


#End Region


#Region "Save / Load"

    ''' <summary>
    ''' Reads the first child element of s, which matches SaveLayout adding its root element to the
    ''' element it is given. Entries are restored first, then the conditions, then the symbol, and
    ''' finally the saved selection is reopened in the editor.
    ''' </summary>
    Public Sub LoadLayout(s As XElement) Implements ILayout.LoadLayout
        Dim xRoot As XElement = s.Elements.FirstOrDefault
        If Not xRoot Is Nothing Then
            Dim xOrderPairs As XElement = xRoot.Element("OrdersPairs")
            OrderPairs.Clear()

            myCVS_Conditions.Clear()
            If Not xOrderPairs Is Nothing Then
                For Each xClip In xOrderPairs.Elements
                    ' Each child of "OrdersPairs" rebuilds one entry, in saved order.
                    OrderPairs.Add(New GD(xClip))
                Next
            End If

            ConditionSelector1.LoadLayout(xRoot)
            myCVS_Conditions.Clear()
            ConditionSelector1.ClearIndicator()

            If Not xRoot Is Nothing Then
                If Not xRoot.Element("Conditions") Is Nothing Then

                    Dim xStrategyNodeRoot As XElement = xRoot.Element("Conditions")

                    Dim x_mymarketland As MarketCondition = Nothing
                    Dim x_mymarketsetting As New Abstracts.MarketConditionSettingReference
                    Dim XNameName As String = x_mymarketsetting.GetXElementName

                    For Each xNode As XElement In xStrategyNodeRoot.Elements ' This loops only through root strategy groups
                        ' Nodes whose name contains the settings reference's element name are
                        ' rebuilt as whole references under their own Key. Any other node is keyed
                        ' by its node name, with its strategy built from its first child node.
                        ' Dictionary.Add throws if two nodes give the same key.
                        If xNode.Name.LocalName.Contains(XNameName) Then
                            x_mymarketsetting = New Abstracts.MarketConditionSettingReference(xNode)
                            myCVS_Conditions.Add(x_mymarketsetting.Key, x_mymarketsetting)
                        Else

                            myCVS_Conditions.Add(xNode.Name.LocalName, New garleDor.Abstracts.MarketConditionSettingReference(xNode.Name.LocalName, xNode.Name.LocalName, New garleDor.Abstracts.MarketCondition(xNode.FirstNode)))


                        End If
                    Next
                    xStrategyNodeRoot = Nothing

                    ' Refreshes the selector's indicator only after the whole dictionary has been
                    ' rebuilt.
                    ConditionSelector1.SetConditionIndicator(myCVS_Conditions)
                End If
            End If

            ' "Q" holds the symbol override and "G" holds the GUID of the selected entry, both as
            ' written by SaveLayout.
            SymbolOverride.Text = Abstracts.SuperSubBaseAbstract.LoadAttributeShared(xRoot, "Q")
            LoadOrderByGUID(Abstracts.SuperSubBaseAbstract.LoadAttributeShared(xRoot, "G"))
        End If

        ' Runs even when s has no child element, so the editor and instructions visibility always
        ' matches the current entry count.
        ShowTools()
    End Sub
    Public Sub SaveLayout(e As XElement) Implements ILayout.SaveLayout


        Dim xRoot As XElement = Abstracts.SuperSubBaseAbstract.CreateNewXElement(Me)
        Dim xOrderPairs As XElement = Abstracts.SuperSubBaseAbstract.CreateNewByName("OrdersPairs")
        For Each OrderPair As GD In OrderPairs
            xOrderPairs.Add(OrderPair.Save)
        Next
        xRoot.Add(xOrderPairs)


        ' Only the selected entry's GUID is stored; LoadLayout uses it to reopen that entry.
        Abstracts.SuperSubBaseAbstract.SaveAttributeShared(xRoot, "G", SelectedOrder.Key.ItemGUID)
        Abstracts.SuperSubBaseAbstract.SaveAttributeShared(xRoot, "Q", SymbolOverride.Text)


        ConditionSelector1.SaveLayout(xRoot)
        ' The "Conditions" element is added only if at least one dictionary value is not Nothing,
        ' so LoadLayout skips it when nothing was set.
        If myCVS_Conditions.Count > 0 Then

            Dim hasCondition As Boolean = False
            Dim xConditions = Abstracts.SuperSubBaseAbstract.CreateNewByName("Conditions")
            For Each NewCondition In myCVS_Conditions
                If Not NewCondition.Value Is Nothing Then
                    xConditions.Add(NewCondition.Value.Save)
                    hasCondition = True
                End If
            Next
            If hasCondition Then xRoot.Add(xConditions)
            xConditions = Nothing

        End If
        e.Add(xRoot)

    End Sub
#End Region


#Region "IForm"

    Private Sub LoadForm()
        myCVS.Source = OrderPairs

        OrderApp = A.MasterHolder.GetMaster.Applications.Order
        ConditionSelector1.Tip = "Click to associate strategies with entire 'Packaged Order'."

        With DataGrid1
            .HeadersVisibility = System.Windows.Controls.DataGridHeadersVisibility.Column
            .AutoGenerateColumns = False
            .GridLinesVisibility = DataGridGridLinesVisibility.Horizontal
            .HorizontalGridLinesBrush = New SolidColorBrush(Colors.LightGray)
            .SelectionMode = DataGridSelectionMode.Single
            .MinColumnWidth = 16

            .AlternatingRowBackground = New SolidColorBrush(Colors.White)
            .FontSize = 10
            .AllowDrop = True
            .CanUserSortColumns = True
            .FrozenColumnCount = 1
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
            .ItemsSource = Me.myCVS.View
            .CanUserAddRows = False
        End With
        ' Passing True for handledEventsToo lets this handler run even after the DataGrid has
        ' handled the click for row selection; without it, clicking a row would not load it.
        DataGrid1.AddHandler(DataGrid.MouseLeftButtonDownEvent, New System.Windows.Input.MouseButtonEventHandler(AddressOf DataGrid1_MouseLeftButtonDown), True)

        StackOrder.Children.Add(OrderForm)


        ConditionSelector1.MinWidth = 80
        PanelConditions.Children.Add(ConditionSelector1)


        OrderPairs.Clear()
        ShowTools()

        ' The embedded editor is shown without its form-selection options.
        OrderForm.ShowFormSelectionOptions = Visibility.Collapsed
    End Sub

    Private Sub DataGrid1_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' The DataContext is read late-bound. The check on BaseAbstract filters out clicks on
        ' separators, and a failed cast to GD is caught and ignored.
        If Not TypeOf e.OriginalSource.DataContext Is garleDor.Abstracts.BaseAbstract Then       'seems to respond to row separator and column separator; using type to establish if we clicked a row, not a separator
            Exit Sub
        End If
        Try
            LoadOrder(CType(e.OriginalSource.DataContext, GD))
        Catch
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Clicking the row already in the editor does nothing. Otherwise the editor's current content
    ''' is saved to the previous entry before the new entry's layout replaces it.
    ''' </summary>
    Private Sub LoadOrder(ByVal val As GD)
        If Not SelectedOrder.Key Is Nothing Then
            If SelectedOrder.Key.ItemGUID = val.Key.ItemGUID Then Exit Sub
        End If
        SaveAndReleaseOrderFromForm()
        Dim x As XElement = Nothing

        Try
            ' If no entry matches, FirstOrDefault returns Nothing and reading Value throws; the
            ' Catch leaves x as Nothing, so the editor keeps its content.
            x = OrderPairs.Where(Function(o) o.Key.ItemGUID = val.Key.ItemGUID).FirstOrDefault.Value

        Catch
        End Try

        Try
            If Not x Is Nothing Then
                OrderForm.LoadLayout(x)
            End If

        Catch : End Try
        ' The selection moves to val even when no layout was loaded, as happens for a new entry
        ' whose Value is still empty.
        SelectedOrder = val
        ShowTools()
    End Sub


#End Region

#Region "Routine"

    Public Property Order As Abstracts.Order Implements ICreateOrders.Order
        Get
            ' Flushes the editor first, so the selected entry's Key reflects unsaved edits before
            ' ToOrder is called.
            SaveAndReleaseOrderFromForm()

            ' With no entries, an empty order is returned, and no group settings or strategies are
            ' applied.
            If OrderPairs.Count = 0 Then Return New Abstracts.Order

            Dim xOrder As New garleDor.Abstracts.Order
            With xOrder
                ' Session, routing, term and order type are fixed for every packaged order; only
                ' the symbol comes from the form.
                .marketSession = garleDor.Abstracts.OrderBase.EnumMarketSession.ExtendedHours
                .routingDestination = garleDor.Abstracts.OrderBase.EnumRoutingDestination.NewYorkStockExchange
                .orderTerm = Abstracts.OrderBase.EnumOrderTerm.Day
                .groupOrderType = garleDor.Abstracts.OrderBaseSupersub.EnumGroupOrderType.Pacakged
                .orderType = garleDor.Abstracts.OrderBase.EnumOrderType.LimitOrder
                .symbol = SymbolOverride.Text
            End With


            ' Each entry contributes one child order. For example, three rows give a group holding
            ' three orders, in grid order.
            For Each OrderPair As GD In OrderPairs
                Dim xOrd As Abstracts.Order = OrderPair.Key.ToOrder
                xOrder.Add(xOrd)
            Next

            xOrder.SyncTerms()
            xOrder.SyncRouting()
            Try
                Try
                    ' In VB, a String compared with "= Nothing" is also true for an empty string,
                    ' so a blank symbol box skips the symbol sync. If the sync throws, an empty
                    ' order is returned, as for any other step below.
                    If Not xOrder.symbol = Nothing Then xOrder.SyncOrderSymbol()
                Catch ex As Exception
                    Return New Abstracts.Order
                End Try

                xOrder.orderAction = garleDor.Abstracts.OrderBase.enumOrderAction.None  ' GroupOrders have no action; those actions are under each order in the group 

                ' Set on the group order only; the child orders come from each entry's
                ' Key.ToOrder.
                xOrder.IgnoreAssociatedOrderNumber = True

                ' "Order" strategies are copied into Conditions and "Cancel" strategies into
                ' CancelConditions, so edits in the selector later do not change this order.
                CopyStrategiesToOrder(xOrder, "Order")
                CopyStrategiesToOrder(xOrder, "Cancel")

                xOrder.ApplyRules()
                xOrder.OrderOrigin = Abstracts.OrderBaseSupersub.EnumOrderOrigin.OrderEntryForm

                xOrder.TimeStamp()
            Catch ex As Exception
                ' An order that could not be completed is not returned; an empty order is returned instead.
                Return New Abstracts.Order
            End Try
            Return xOrder
        End Get
        Set(value As Abstracts.Order)

        End Set
    End Property


    ''' <summary>
    ''' Only the exact key "Cancel" is routed to CancelConditions; "Order" and any other key go to
    ''' Conditions.
    ''' </summary>
    Private Sub AddStrategyToOrder(ByVal xOrder As Abstracts.Order, ByVal xStrategyKey As String, ByVal xStrategy As Abstracts.MarketCondition)
        Select Case xStrategyKey
            Case "Cancel"
                xOrder.CancelConditions.Add(xStrategy)
            Case Else
                xOrder.Conditions.Add(xStrategy)
        End Select
    End Sub


    ''' <summary>
    ''' A missing key adds nothing. A root system strategy is unwrapped so that each child condition
    ''' is added as its own copy; any other strategy is copied whole. An exception stops copying for
    ''' that key and is swallowed.
    ''' </summary>
    Private Sub CopyStrategiesToOrder(ByVal xorder As Abstracts.Order, ByVal xStrategyKey As String)
        Try
            If Not myCVS_Conditions.ContainsKey(xStrategyKey) Then Exit Sub
            If myCVS_Conditions(xStrategyKey).Strategy.IsRootSystemType Then
                For Each childCondition As garleDor.Abstracts.MarketCondition In myCVS_Conditions(xStrategyKey).Strategy.Items
                    AddStrategyToOrder(xorder, xStrategyKey, childCondition.Copy())
                Next childCondition
            Else
                AddStrategyToOrder(xorder, xStrategyKey, myCVS_Conditions(xStrategyKey).Strategy.Copy())
            End If
        Catch

        End Try
    End Sub


    ''' <summary>
    ''' Rebuilds the dictionary from what the selector hands back, keeping only strategies that have
    ''' conditions. "Cancel" groups are set to Group_Any and all others to Group_All on the incoming
    ''' objects, before copies are stored.
    ''' </summary>
    Private Sub LoadDatadictionaryFromOriginalOrder(myCvsConditions As Dictionary(Of String, garleDor.Abstracts.MarketConditionSettingReference)) Handles ConditionSelector1.OnLoadConditionsBackIn
        ConditionSelector1.ClearIndicator()
        myCVS_Conditions.Clear()

        For Each xStrategy In myCvsConditions
            If Not xStrategy.Value.Strategy Is Nothing Then
                If xStrategy.Value.Strategy.HasConditions Then
                    Select Case xStrategy.Key
                        Case "Cancel"
                            xStrategy.Value.Strategy.GroupType = garleDor.Abstracts.MarketCondition.EnumGroupType.Group_Any
                        Case Else
                            xStrategy.Value.Strategy.GroupType = garleDor.Abstracts.MarketCondition.EnumGroupType.Group_All
                    End Select
                    myCVS_Conditions.Add(xStrategy.Key, xStrategy.Value.Copy)
                End If
            End If
        Next
        ConditionSelector1.SetConditionIndicator(myCVS_Conditions)
    End Sub

    ''' <summary>
    ''' Makes sure both the "Order" and "Cancel" keys exist, adding empty references where missing,
    ''' then fills the selector's dictionary with copies. The passed dictionary must not already
    ''' hold those keys, because Add throws on duplicates.
    ''' </summary>
    Private Sub LoadImprintDictionaryWithDefaultStrategies(dictionary As Dictionary(Of String, MarketConditionSettingReference)) Handles ConditionSelector1.OnSetConditions
        Dim xKeys As String() = "Order,Cancel".Split(","c)
        For Each xKey In xKeys
            If Not myCVS_Conditions.Keys.Contains(xKey) Then
                myCVS_Conditions.Add(xKey, New MarketConditionSettingReference(xKey, xKey, Nothing))
            End If
        Next
        For Each xKey In xKeys
            dictionary.Add(xKey, If(myCVS_Conditions(xKey) Is Nothing, Nothing, myCVS_Conditions(xKey).Copy))
        Next

    End Sub

    ''' <summary>
    ''' The new entry is selected through LoadOrder, which saves the previous entry. Because the new
    ''' entry has no stored layout, NewForm then clears the editor for it.
    ''' </summary>
    Private Sub NewOrder()
        Dim newOrderPair As New GD
        OrderPairs.Add(newOrderPair)
        LoadOrder(newOrderPair)
        OrderForm.NewForm()
    End Sub

    Private Sub LoadOrderByGUID(ByVal orderGUID As String)

        ' An unknown or empty GUID matches nothing, and the current selection is kept.
        Dim x As GD = OrderPairs.Where(Function(o) o.Key.ItemGUID = orderGUID).FirstOrDefault
        If Not x Is Nothing Then
            LoadOrder(x)
        End If
    End Sub

    ''' <summary>
    ''' Writes the editor's order into the matching entry's Key with CopyFrom and its layout XML
    ''' into the entry's Value. If SelectedOrder matches no entry, as after a removal, both are
    ''' discarded.
    ''' </summary>
    Private Sub SaveAndReleaseOrderFromForm()
        Dim ord As garleDor.Abstracts.Order = OrderForm.Order

        ' LoadOrder later passes this wrapper element back to OrderForm.LoadLayout.
        Dim x As XElement = Abstracts.SuperSubBaseAbstract.CreateNewByName("Root")
        OrderForm.SaveLayout(x)

        Dim selectedPair As GD = OrderPairs.Where(Function(y) y.Key.ItemGUID = SelectedOrder.Key.ItemGUID).FirstOrDefault

        If Not selectedPair Is Nothing Then
            If Not selectedPair.Key Is Nothing Then

                selectedPair.Key.CopyFrom(ord)
                selectedPair.Value = x
            End If
        End If

    End Sub
#End Region

    Private Sub btnAdd_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnAdd.Click
        NewOrder()
        ShowTools()
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnRemove.Click
        If OrderPairs.Count > 0 Then
            Dim HasRemoval As Boolean = False
            ' ToList takes a snapshot of the matches before removing them, because changing the
            ' ObservableCollection while enumerating the Where query would throw.
            OrderPairs.Where(Function(o) o.Key.ItemGUID = SelectedOrder.Key.ItemGUID).ToList.ForEach(Sub(o)
                                                                                                        OrderPairs.Remove(o)
                                                                                                        HasRemoval = True
                                                                                                    End Sub)
            ' Replacing SelectedOrder means the next flush finds no entry, so the removed entry's
            ' editor content is not written back anywhere.
            If HasRemoval Then SelectedOrder = New GD
        End If
        ' Passing True hides the editor even if entries remain, until another row is clicked.
        ShowTools(True)
    End Sub

    ''' <summary>
    ''' The editor is shown only when entries exist and OverRide is False; the instructions show
    ''' otherwise. For example, with 3 entries and OverRide True, the editor is hidden and the
    ''' instructions are shown.
    ''' </summary>
    Private Sub ShowTools(Optional OverRide As Boolean = False)
        StackOrder.Visibility = UIHelper.ToVisibilityHidden(Not OverRide AndAlso OrderPairs.Count > 0)
        StackOrderInstructions.Visibility = UIHelper.ToVisibilityHidden(OrderPairs.Count = 0 OrElse Not StackOrder.Visibility = Visibility.Visible)
        ScrollViewer1.UpdateLayout()
        StackOrderWorkspace.UpdateLayout()
    End Sub

    Private Sub OrderForm_OnFormChanged() Handles OrderForm.OnFormChanged
    End Sub

    Private Sub Packaged_Order_Form_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles MyBase.SizeChanged
        Try
            ' Keeps the embedded editor as tall as the visible scroll area; errors, such as
            ' OrderForm being Nothing after Dispose, are ignored.
            OrderForm.Height = ScrollViewer1.ActualHeight
        Catch ex As Exception
        End Try
    End Sub


End Class
