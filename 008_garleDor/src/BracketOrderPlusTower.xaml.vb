' Hosts a price ladder grid beside a grid of order-leg columns and links the bracket order price
' points in those columns to whatever listens to this control's events. Point actions arrive
' through public methods that mostly just raise a matching event. Bulk work such as syncing order
' data, P&L updates, removal and grid-change refreshes is passed on to every column in
' ColumnsGrid. A point's vertical position comes from the on-screen positions of price labels,
' found by walking the price grid's visual tree. Two context menus, one for trigger types and one
' for leg options, are built once in the constructor from enum members and strategy addins. Each
' time one opens for a different point it is re-filtered and re-checked, and clicks on its items
' go back to that point.
Imports System.Globalization
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports garleDor.Abstracts
Imports garleDor.Abstracts.OrderBase
Imports garleDor.Addin
Imports garleDor.Interfaces

Partial Public NotInheritable Class BracketOrderPlusTower
    Inherits System.Windows.Controls.UserControl
    Implements ILayout, IDisposable

    ''' <summary>
    ''' Maximum number of columns AddColumn will create; with the value 1, every AddColumn call
    ''' after the first column exists does nothing.
    ''' </summary>
    Friend ColumnLimit As Integer = 1
    Public HoldPosition As Object
    Private disposedValue As Boolean

    ''' <summary>
    ''' Both menus are built here, once, after InitializeComponent. Whether the advanced
    ''' leg-behavior items appear is therefore fixed by the config flag as it stands when the
    ''' control is constructed.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        FormatTriggerMenuExplicityForSuperSub()
        FormatSideOptionsMenu()
    End Sub

    ''''''''''''''''''''''' Dispose Region Area '''''''''''''''''''''''''''''''''''''''''''''''''''''
#Region "Dispose Region Area"

    ''' <include file='include\disposal.xml' path='comments/member[@name="Dispose"]/*'/>
    Protected Overloads Sub Dispose(ByVal disposing As Boolean)
        ' disposedValue makes repeated Dispose calls harmless; the flag is set even when disposing
        ' is False, so a later call with True still exits here.
        If Me.disposedValue Then Exit Sub
        If disposing Then
            ' Both menus are disposed before the columns are torn down, and RemoveAllColumns also
            ' clears the grid so no disposed column stays in ColumnsGrid.
            Me.TriggerMenu.Dispose()
            Me.OrderLegOptionMenu.Dispose()
            RemoveAllColumns()

        End If
        Me.disposedValue = True
    End Sub

    ''' <include file='include\disposal.xml' path='comments/member[@name="Dispose"]/*'/>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Standard dispose pattern: release managed resources, then tell the GC that no finalizer
        ' pass is needed for this instance.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    ''''''''''''''''''''''' Events Region Area '''''''''''''''''''''''''''''''''''''''''''''''''''''
#Region "Events Region Area"


    ''' <summary>
    ''' These events are this control's outward interface; the public methods further down raise
    ''' them so that point actions reported here reach the handlers listening on this control.
    ''' </summary>
    Public Event OnRegisterPoint(b As BracketOrderPricePoint, ParentPoint As PriceTowerPricePoint)
    Public Event OnUnRegisterPoint(b As BracketOrderPricePoint)
    Public Event OnUpdatePrice(b As BracketOrderPricePoint)

    ''' <summary>
    ''' Carries the point's type, its trail price and trail-by mode as separate arguments, alongside
    ''' the point itself.
    ''' </summary>
    Public Event OnTrailAmount(e As OrderBase.EnumOrderPointType, p As Double, t As OrderBaseSupersub.EnumTrailByType, b As BracketOrderPricePoint)
    Public Event OnTriggerUpdate(e As OrderBase.EnumOrderPointType, t As OrderBase.EnumTriggerType, b As BracketOrderPricePoint)
    Public Event OnUpdatePointAddRemove()
    Public Event OnSelectionChanged(b As BracketOrderPricePoint)
    Public Event OnUnSelectAll()
    Public Event OnPointRemoved()
    Public Event OnRemoveAnythingMarkedForRemoval()
    Public Event OnNotifyRemovePoint(ItemGUID$)

    Public Event OnDataEvent()
    Public Event OnDoubleClick(b As BracketOrderPricePoint)

    Public Event OnUpdateTowerWithNewBasePrice(e As Decimal)


    ''' <summary>
    ''' Public entry point for raising OnUpdatePointAddRemove from outside the control.
    ''' </summary>
    Public Sub NotifiyUpdatePointAddRemove()
        RaiseEvent OnUpdatePointAddRemove()
    End Sub

#End Region


    ''''''''''''''''''''''Property Region Area '''''''''''''''''''''''''''''''''''''''''''''''''''''

#Region "Property Region Area"
    ''' <summary>
    ''' Price step between adjacent ladder rows; GetYBasedOnPrice2 divides by it, so it must be
    ''' non-zero before that method is used.
    ''' </summary>
    Public Property Increment As Decimal

    ''' <summary>
    ''' Passes straight through to the price grid, so binding here fills the ladder whose labels the
    ''' positioning methods read.
    ''' </summary>
    Public Property ItemsSource() As System.Collections.IEnumerable
        Get
            Return Me.PriceGridControl.ItemsSource
        End Get
        Set(value As System.Collections.IEnumerable)
            Me.PriceGridControl.ItemsSource = value
        End Set
    End Property

    ''' <summary>
    ''' Raw pixel offset of the body scroll viewer; reads as 0 when there is nothing to scroll, and
    ''' failed sets are ignored.
    ''' </summary>
    Public Property CurrentScrollPosition As Double
        Get
            Return GetScrollVerticalPosition()
        End Get
        Set(value As Double)
            Try
                SetScrollVerticalPosition(value)
            Catch
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Scroll position as a fraction of the scrollable height, e.g. offset 150 of a scrollable
    ''' height of 300 reads as 0.5, and setting 0.5 when the height is 400 scrolls to 200.
    ''' </summary>
    Public Property CurrentScrollPositionByPercentage As Double
        Get
            Return GetScrollVerticalPositionAsPercentage()
        End Get
        Set(value As Double)
            Try
                SetScrollVerticalPositionByPercentage(value)
            Catch
            End Try
        End Set
    End Property

#End Region

    ''''''''''''''''''''''Data Maintenance Region Area '''''''''''''''''''''''''''''''''''''''''''''''''''''
#Region "Data Maintenance Region Area"

    ''' <summary>
    ''' Smart Add a new column to the grid
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub InitGrid()

        ' Ensures the single column exists first; ManageBracketOrderPlacment has an empty body.
        AddColumnIfNoneExist()
        ManageBracketOrderPlacment()
    End Sub

    ''' <summary>
    ''' Passes a grid change to every column. The typed loop variable expects every child of
    ''' ColumnsGrid to be a BracketedOrderPlusColumn, which holds because AddColumn is the only
    ''' place children are added.
    ''' </summary>
    Friend Sub UpdateBasedOnGridChange()
        For Each c As BracketedOrderPlusColumn In Me.ColumnsGrid.Children
            c.UpdateBasedOnGridChange()
        Next
    End Sub

    ''' <summary>
    ''' Lighter refresh run on every scroll change, which only asks each column to reposition its
    ''' legs.
    ''' </summary>
    Friend Sub UpdateBasedOnGridChange_LegPositionOnly()
        For Each c As BracketedOrderPlusColumn In Me.ColumnsGrid.Children
            c.UpdateBasedOnGridChange_LegPositionOnly()
        Next
    End Sub

    Friend Sub ManageBracketOrderPlacment()

    End Sub

    ''' <summary>
    ''' Add a column to the grid if no columns exist
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub AddColumnIfNoneExist()
        ' Guards against adding a second column on repeated InitGrid calls.
        If Me.ColumnsGrid.Children.Count = 0 Then
            AddColumn()
        End If


    End Sub

    ''' <summary>
    ''' Add a new column to the grid
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub AddColumn()
        AddColumn(New BracketedOrderPlusColumn)
    End Sub

    ''' <summary>
    ''' Add a new column to the grid
    '''   Adjust the column count
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub AddColumn(ByVal e As BracketedOrderPlusColumn)

        ' The column definition is added before the child, so Count - 1 is the index of the
        ' definition just created and the new column lands in its own slot.
        If ColumnsGrid.Children.Count < ColumnLimit Then
            AddColumnDefinitionAndUpdate()
            ' The column gets a back reference to this tower before it joins the visual tree.
            e.ParentControl = Me
            Me.ColumnsGrid.Children.Add(e)
            Grid.SetColumn(e, ColumnsGrid.ColumnDefinitions.Count - 1)
        End If


    End Sub

    ''' <summary>
    ''' remove all colums from the grid
    '''   Adjust the column count
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub RemoveAllColumns()

        ' Children are copied to a list first so disposing each column does not alter the
        ' collection being walked. Each child is cast to a column, so any other child type would
        ' throw here.
        Dim l As List(Of UIElement) = Me.ColumnsGrid.Children.Cast(Of UIElement).ToList
        l.ForEach(Sub(a) DirectCast(a, BracketedOrderPlusColumn).Dispose())
        Me.ColumnsGrid.Children.Clear()
        ' Clearing the definitions too means the next AddColumn starts again at column index 0.
        Me.ColumnsGrid.ColumnDefinitions.Clear()

    End Sub


    ''' <summary>
    ''' Every column gets a fixed width of 240 device-independent pixels.
    ''' </summary>
    Private Sub AddColumnDefinitionAndUpdate()

        With Me.ColumnsGrid
            .ColumnDefinitions.Add(New ColumnDefinition)
            .ColumnDefinitions(ColumnsGrid.ColumnDefinitions.Count - 1).Width = New GridLength(240)
        End With


    End Sub

    ''' <summary>
    ''' Restores the raw pixel scroll offset stored under the ScrollPosition attribute, defaulting
    ''' to 0 when the attribute is absent.
    ''' </summary>
    Public Sub LoadLayout(e As XElement) Implements ILayout.LoadLayout
        CurrentScrollPosition = SuperSubBaseAbstract.LoadAttributeShared(e, "ScrollPosition", 0)
    End Sub

    ''' <summary>
    ''' Saves the raw pixel offset, not the percentage, so a ladder of different height restores to
    ''' the same pixel position.
    ''' </summary>
    Public Sub SaveLayout(e As XElement) Implements ILayout.SaveLayout
        SuperSubBaseAbstract.SaveAttributeShared(e, "ScrollPosition", CurrentScrollPosition)
    End Sub

    ''' <summary>
    ''' Keeps the price grid as wide as this control; run from every SizeChanged event, and any
    ''' failure is swallowed so a resize never throws.
    ''' </summary>
    Public Sub SizeControls()
        Try
            Try
                PriceGridControl.Width = Me.ActualWidth
            Catch
            End Try
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BracketOrderPlusTower_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        SizeControls()
    End Sub

    Public Shared Function GetRootWindow(l As FrameworkElement) As Window
        Return Window.GetWindow(l)
    End Function

    ''' <summary>
    ''' Returns the control's top-left corner in the coordinates of the window hosting it; for
    ''' Nothing it returns a default Point, which is (0,0).
    ''' </summary>
    Public Function GetPosition(l As Control) As Point
        If l Is Nothing Then Return Nothing
        Return l.TransformToVisual(GetRootWindow(l)).Transform(New Point(0, 0))
    End Function

    ''' <summary>
    ''' Safe visual-tree step: returns Nothing when v has no children, the index is past the end, or
    ''' VisualTreeHelper throws (for example when v is not a visual).
    ''' </summary>
    Public Function GetChildControl(v As Object, index As Integer) As Object
        Try
            Dim ChildCount As Integer = VisualTreeHelper.GetChildrenCount(v)
            If ChildCount = 0 OrElse Not index < ChildCount Then Return Nothing
            Return VisualTreeHelper.GetChild(v, index)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reaches a ladder row label by walking a fixed path: the price grid's first child, that
    ''' element's first child, the child at index (one per row), then that row's first child cast to
    ''' Label. Any missing level returns Nothing, and any cast failure is caught and also gives
    ''' Nothing.
    ''' </summary>
    Public Function GetLabel(index As Integer) As Label
        Try
            Dim o As Object = GetChildControl(PriceGridControl, 0)
            If o Is Nothing Then Return Nothing
            o = GetChildControl(o, 0)
            If o Is Nothing Then Return Nothing
            o = GetChildControl(o, index)
            If o Is Nothing Then Return Nothing
            Return CType(GetChildControl(o, 0), Label)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Linear scan from row 0 until GetLabel runs out of rows, returning the first label whose
    ''' Content unboxes to exactly p. Content that is not a Decimal throws and the catch returns
    ''' Nothing.
    ''' </summary>
    Public Function GetLabelBasedOnPrice(p As Decimal) As Label
        Dim i As Integer
        Try
            Dim L As Label = GetLabel(i)
            If L Is Nothing Then Return Nothing
            While L IsNot Nothing
                If DirectCast(L.Content, Decimal) = p Then Return L
                i += 1
                L = GetLabel(i)
            End While
            Return Nothing
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload that positions the point at its own current price.
    ''' </summary>
    Public Function GetYBasedOnPrice(PricePoint As BracketOrderPricePoint) As Double
        Return GetYBasedOnPrice(PricePoint, PricePoint.Price)
    End Function

    ''' <summary>
    ''' Y of the price's row relative to the point's parent control. If no row label shows that
    ''' price, the point keeps its current Y.
    ''' </summary>
    Public Function GetYBasedOnPrice(PricePoint As BracketOrderPricePoint, Price As Decimal) As Double
        Dim L As Label = GetLabelBasedOnPrice(Price)
        If L Is Nothing Then
            Return PricePoint.Y
        Else
            Return GetPosition(L).Y - GetPosition(PricePoint.ParentControl).Y
        End If
    End Function

    ''' <summary>
    ''' Computes Y arithmetically from the first two row labels instead of searching for the exact
    ''' price. Example: first label at Y 100 showing 10.00, second at Y 120, so row height is 20.
    ''' With Increment 0.25 and Price 10.50 the price is 2 rows away, giving 100 - 2*20 = 60, and a
    ''' parent at Y 30 yields 30. Higher prices therefore map upward. Fewer than two labels falls
    ''' back to the point's current Y.
    ''' </summary>
    Public Function GetYBasedOnPrice2(PricePoint As BracketOrderPricePoint, Price As Decimal) As Double
        Dim FirstLabel As Label = GetLabel(0)
        Dim SecondLabel As Label = GetLabel(1)
        If FirstLabel Is Nothing OrElse SecondLabel Is Nothing Then
            Return PricePoint.Y
        Else
            Dim FirstY As Double = GetPosition(FirstLabel).Y
            Dim SecondY As Double = GetPosition(SecondLabel).Y
            Dim RowHeight As Double = Math.Abs(FirstY - SecondY)
            Dim BasePrice As Decimal = CDec(FirstLabel.Content)
            Dim PriceDifference As Decimal = Price - BasePrice
            Return FirstY - CDbl(PriceDifference / Increment) * RowHeight - GetPosition(PricePoint.ParentControl).Y
        End If
    End Function

    ''' <summary>
    ''' Snaps a mouse Y to a ladder row, writes that row's price into the point and returns the
    ''' row's Y relative to the point's parent. e is compared with window-relative label positions,
    ''' so it must use the same window coordinates. Example: row 0 label at Y 50 with height 20
    ''' starts at 40; e.Y 95 gives floor(55/20) = row 2. Values above the first row clamp to row 0.
    ''' A missing point or any exception returns 0.
    ''' </summary>
    Public Function GetNormalizedPricePointPosition(PricePoint As BracketOrderPricePoint, e As Point) As Double
        If PricePoint Is Nothing Then Return 0
        Try
            Dim L As Label = GetLabel(0)
            Dim LabelPosition As Point = GetPosition(L)
            Dim LabelHeight As Double = L.Height
            Dim RowIndex As Integer = CInt(Math.Max(Math.Floor((e.Y - (LabelPosition.Y - LabelHeight / 2)) / LabelHeight), 0))
            L = GetLabel(RowIndex)
            If L Is Nothing Then Return PricePoint.Y
            LabelPosition = GetPosition(L)
            ' The price is taken from the row's PriceTowerItem data context rather than the label
            ' text.
            PricePoint.Price = CType(L.DataContext, PriceTowerItem).Price
            Return LabelPosition.Y - GetPosition(PricePoint.ParentControl).Y
        Catch ex As Exception
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' RegisterPoint, UnRegisterPoint and UpdatePrice only relay to their events; the listeners do
    ''' the actual bookkeeping.
    ''' </summary>
    Public Sub RegisterPoint(PricePoint As BracketOrderPricePoint, ParentPoint As PriceTowerPricePoint)
        RaiseEvent OnRegisterPoint(PricePoint, ParentPoint)
    End Sub

    Public Sub UnRegisterPoint(PricePoint As BracketOrderPricePoint)
        RaiseEvent OnUnRegisterPoint(PricePoint)
    End Sub

    Public Sub UpdatePrice(PricePoint As BracketOrderPricePoint)
        RaiseEvent OnUpdatePrice(PricePoint)
    End Sub

    ''' <summary>
    ''' Scrolling moves the ladder under the legs, so their positions must be recomputed on every
    ''' scroll change.
    ''' </summary>
    Private Sub ScrollViewBody_ScrollChanged(sender As Object, e As ScrollChangedEventArgs) Handles ScrollViewBody.ScrollChanged
        UpdateBasedOnGridChange_LegPositionOnly()
    End Sub

    ''' <summary>
    ''' Sync the order information to every column
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SyncOrderInformation(e As PriceTowerPricePoints)

        ' Each column gets the same point collection and syncs itself from it.
        For Each c As BracketedOrderPlusColumn In Me.ColumnsGrid.Children
            c.SyncOrderInformation(e)
        Next

    End Sub

#End Region

    ''''''''''''''''''''''Menu Maintenance Region Area '''''''''''''''''''''''''''''''''''''''''''''''''''''

#Region "Menu Maintenance Region Area"


    ''' <summary>
    ''' Declared WithEvents so the OnItemClick handlers below are wired up. The menu item fields
    ''' further down are also compared by identity in OrderLegOptionMenu_OnItemClick to tell which
    ''' submenu was used.
    ''' </summary>
    Private WithEvents OrderLegOptionMenu As New MenuExtended()
    Private WithEvents TriggerMenu As New MenuExtended()

    Private WithEvents MenuRelativePriceLeg As New MenuItemExtended


    Private WithEvents MenuCancelBehavior As New MenuItemExtended
    Private WithEvents MenuPendingBehavior As New MenuItemExtended
    Private WithEvents MenuRejectBehavior As New MenuItemExtended


    ''' <summary>
    ''' Last config dialog geometry as an invariant-culture "width,height,top,left" string, e.g.
    ''' "450,500,100,200"; it lives only as long as this control instance.
    ''' </summary>
    Private ConfigWindowPreviousWindowSize As String

    ''' <summary>
    ''' The trigger menu is built from every EnumTriggerType member; the Contingent_Entry argument
    ''' is not used by FormatlPossibleTriggersMenu.
    ''' </summary>
    Private Sub FormatTriggerMenuExplicityForSuperSub()

        'add the explicit additional supersub triggers
        FormatlPossibleTriggersMenu(TriggerMenu, OrderBase.EnumTriggerType.Contingent_Entry)

    End Sub


    ''' <summary>
    ''' Filters trigger members out of the menu by name, case-sensitively: any name containing
    ''' "Equal" or "Auto" is skipped.
    ''' </summary>
    Public Function CanAddToMenu(A As OrderBase.EnumTriggerType) As Boolean
        Return Not A.ToString.Contains("Equal") And Not A.ToString.Contains("Auto")
    End Function


    ''' <summary>
    ''' Adds one child per strategy trigger addin, titled with its Title and tagged with its
    ''' UniqueGUID. TriggerMenu_OnItemClick takes non-numeric tags such as these and opens the
    ''' config dialog for that addin.
    ''' </summary>
    Private Sub FormatCustomTriggersEditingInMenuItem(ByVal A As MenuItemExtended)
        Dim M As New MenuItemExtended
        For Each AddinAb As AddinClassInfo In GetMaster.Applications.Strategy.StrategyTriggers
            M = New MenuItemExtended With {.Header = AddinAb.Title, .Tag = AddinAb.UniqueGUID}
            A.Add(M)
        Next
    End Sub


    Private Sub FormatForDisplay(ByVal A As MenuItemExtended)

        ' Shortens enum-derived captions, e.g. "Greater Than Or Equal" becomes "> Or =" and "Fill
        ' At Bid" becomes "Fill @ Bid"; " At " needs its spaces so words containing "At" are left
        ' alone.
        A.Content = A.Content.Replace("Greater Than", ">").Replace("Less Than", "<").Replace("Equal", "=").Replace(" At ", " @ ")


    End Sub

    ''' <summary>
    ''' Add the possible triggers to the trigger menu
    ''' </summary>
    ''' <param name="A"></param>
    ''' <remarks></remarks>
    Private Sub FormatlPossibleTriggersMenu(ByVal A As MenuExtended, ByVal B As OrderBase.EnumTriggerType)
        ' AlreadyAddedTriggers maps a group name to that group's parent index in A.Items, so every
        ' later member of the same group is nested under the existing parent instead of creating a
        ' second one.
        Dim item As OrderBase.EnumTriggerType, AlreadyAddedTriggers As New Dictionary(Of String, Integer)
        Dim ParentAdd As MenuItemExtended, TriggerAdd As MenuItemExtended, S As String

        For Each Member As FieldInfo In UIHelper.GetEnumerator(GetType(OrderBase.EnumTriggerType))
            ' item.GetType on the default value supplies the enum type, and each field name is
            ' parsed back to its value case-sensitively.
            item = CType([Enum].Parse(item.GetType, Member.Name, False), OrderBase.EnumTriggerType)

            If Not CanAddToMenu(item) Then
                Continue For
            End If

            ' The member with value 99 becomes a parent of strategy trigger addins, and only when
            ' at least one addin exists; it gets no symbol formatting.
            If item = 99 Then
                If GetMaster.Applications.Strategy.StrategyTriggers.Count > 0 Then
                    A.Add(UIHelper.GetListBoxItemByEnum(item))
                    FormatCustomTriggersEditingInMenuItem(A.Items(A.Items.Count - 1))
                End If

            Else
                'check to see if we need to add a parent to this menu, and if it exist, use it
                If IsItemSupersub(item) Then
                    ' Any member whose name lacks "market" goes under a group parent, e.g. Limits,
                    ' Stops, Trails or Conditionals; names containing "market" are added at top
                    ' level.
                    S = GetSupersubGroupName(item)
                    If AlreadyAddedTriggers.ContainsKey(S) Then
                        ParentAdd = A.Items(AlreadyAddedTriggers(S))
                    Else
                        AlreadyAddedTriggers.Add(S, A.Items.Count)
                        ParentAdd = New MenuItemExtended
                        ParentAdd.Content = S
                        A.Add(ParentAdd)
                    End If
                    TriggerAdd = UIHelper.GetListBoxItemByEnum(item)
                    ParentAdd.Add(TriggerAdd)
                Else
                    TriggerAdd = UIHelper.GetListBoxItemByEnum(item)
                    A.Add(TriggerAdd)
                End If
                FormatForDisplay(TriggerAdd)

            End If
        Next

    End Sub
    ''' <summary>
    ''' The second parameter is unused; the loop adds one child per EnumRelativePriceLegType member,
    ''' in the order UIHelper.GetEnumerator returns them.
    ''' </summary>
    Private Sub FormatRelativeToMenu(ByVal A As MenuItemExtended, ByVal B As OrderBase.EnumRelativePriceLegType)
        Dim item As OrderBase.EnumRelativePriceLegType, M As MenuItemExtended
        For Each Member As FieldInfo In UIHelper.GetEnumerator(GetType(OrderBase.EnumRelativePriceLegType))
            item = CType([Enum].Parse(item.GetType, Member.Name, False), OrderBase.EnumRelativePriceLegType)
            M = UIHelper.GetListBoxItemByEnum(item)
            A.Add(M)
            FormatForDisplay(M)
        Next

    End Sub

    ''' <summary>
    ''' B only supplies the enum type for Enum.Parse and is overwritten as the loop variable; the
    ''' same holds for the rejected and pending variants below.
    ''' </summary>
    Private Sub FormatCancelledOrderMenu(ByVal A As MenuItemExtended, ByVal B As OrderBase.EnumCancelledOrderBehavior)

        Dim M As MenuItemExtended
        For Each Member As FieldInfo In UIHelper.GetEnumerator(GetType(OrderBase.EnumCancelledOrderBehavior))
            B = CType([Enum].Parse(B.GetType, Member.Name, False), OrderBase.EnumCancelledOrderBehavior)
            M = UIHelper.GetListBoxItemByEnum(B)
            A.Add(M)
            FormatForDisplay(M)
        Next
    End Sub
    Private Sub FormatRejectedOrderMenu(ByVal A As MenuItemExtended, ByVal B As OrderBase.EnumRejectedOrderBehavior)

        Dim M As MenuItemExtended
        For Each Member As FieldInfo In UIHelper.GetEnumerator(GetType(OrderBase.EnumRejectedOrderBehavior))
            B = CType([Enum].Parse(B.GetType, Member.Name, False), OrderBase.EnumRejectedOrderBehavior)
            M = UIHelper.GetListBoxItemByEnum(B)
            A.Add(M)
            FormatForDisplay(M)
        Next

    End Sub
    Private Sub FormatPendingOrderMenu(ByVal A As MenuItemExtended, ByVal B As OrderBase.EnumPendingOrderBehavior)

        Dim M As MenuItemExtended
        For Each Member As FieldInfo In UIHelper.GetEnumerator(GetType(OrderBase.EnumPendingOrderBehavior))
            B = CType([Enum].Parse(B.GetType, Member.Name, False), OrderBase.EnumPendingOrderBehavior)
            M = UIHelper.GetListBoxItemByEnum(B)
            A.Add(M)
            FormatForDisplay(M)
        Next

    End Sub

    ''' <summary>
    ''' Builds the leg option menu in a fixed order: configure, relative price, optional advanced
    ''' behaviors, contingent adds, parallel adds, then removal. ToggleOptionsForPoint later
    ''' collapses back-to-back separators.
    ''' </summary>
    Private Sub FormatSideOptionsMenu()
        OrderLegOptionMenu.Add(UIHelper.GetListBoxItemByEnum(BracketOrderPricePoint.EnumOrderLegMenuOptions.Configure_Strategy))
        OrderLegOptionMenu.AddSeparator()
        ' FormatRelativePrice also stores the submenu in MenuRelativePriceLeg, which
        ' SetPendingOrderMenu and the click handler depend on; the other Format*Behavior calls do
        ' the same for their fields.
        OrderLegOptionMenu.Add(FormatRelativePrice)

        If GetMaster.Applications.Config.Order.Show_Advanced_Menus_On_Order_Forms Then
            OrderLegOptionMenu.AddSeparator()
            OrderLegOptionMenu.Add(FormatPendingBehavior)
            OrderLegOptionMenu.Add(FormatCancelBehavior)
            OrderLegOptionMenu.Add(FormatRejectBehavior)
        End If

        OrderLegOptionMenu.AddSeparator()
        OrderLegOptionMenu.Add(UIHelper.GetListBoxItemByEnum(BracketOrderPricePoint.EnumOrderLegMenuOptions.Add_Contingent_Entry))
        OrderLegOptionMenu.Add(UIHelper.GetListBoxItemByEnum(BracketOrderPricePoint.EnumOrderLegMenuOptions.Add_Contingent_Target))
        OrderLegOptionMenu.Add(UIHelper.GetListBoxItemByEnum(BracketOrderPricePoint.EnumOrderLegMenuOptions.Add_Contingent_Stop_Loss))

        OrderLegOptionMenu.AddSeparator()
        OrderLegOptionMenu.Add(UIHelper.GetListBoxItemByEnum(BracketOrderPricePoint.EnumOrderLegMenuOptions.Add_Parallel_Entry))
        OrderLegOptionMenu.Add(UIHelper.GetListBoxItemByEnum(BracketOrderPricePoint.EnumOrderLegMenuOptions.Add_Parallel_Target))
        OrderLegOptionMenu.Add(UIHelper.GetListBoxItemByEnum(BracketOrderPricePoint.EnumOrderLegMenuOptions.Add_Parallel_Stop_Loss))

        OrderLegOptionMenu.AddSeparator()
        OrderLegOptionMenu.Add(UIHelper.GetListBoxItemByEnum(BracketOrderPricePoint.EnumOrderLegMenuOptions.Remove))

        OrderLegOptionMenu.Add(UIHelper.GetListBoxItemByEnum(BracketOrderPricePoint.EnumOrderLegMenuOptions.Remove_All))

    End Sub

#End Region

    ''''''''''''''''''''''Menu Logic Region Area '''''''''''''''''''''''''''''''''''''''''''''''''''''

#Region "Menu Logic Region Area"


    ''' <summary>
    ''' Each column receives the same P&amp;L object.
    ''' </summary>
    Public Sub UpdatePL(ByVal PL As BracketOrderPlusPL)

        For Each c As BracketedOrderPlusColumn In Me.ColumnsGrid.Children
            c.UpdatePL(PL)
        Next
    End Sub

    ''' <summary>
    ''' Decides which trigger items are usable for a point type, recursing into group parents whose
    ''' Tag is empty. Entry, StopLoss and Target map to the addin leg type used to filter strategy
    ''' addins; any other point type leaves OrderLegType at 0.
    ''' </summary>
    Private Sub FormatTriggersEnabled(ByVal Enabled As OrderBase.EnumOrderPointType, ByVal MenuList As IEnumerable(Of MenuItem))

        Dim T As OrderBase.EnumTriggerType, A As Addin.TriggerBase,
            OrderLegType As Addin.TriggerBase.EnumOrderLegType = 0

        'Trigger Paramters
        Select Case Enabled
            Case OrderBase.EnumOrderPointType.EntryPrice
                OrderLegType = Addin.TriggerBase.EnumOrderLegType.Entry
            Case OrderBase.EnumOrderPointType.StopLoss
                OrderLegType = Addin.TriggerBase.EnumOrderLegType.StopLoss
            Case OrderBase.EnumOrderPointType.Target
                OrderLegType = Addin.TriggerBase.EnumOrderLegType.Target
        End Select

        For Each MenuTrigger As MenuItem In MenuList

            T = CInt(MenuTrigger.Tag)
            MenuTrigger.IsEnabled = True

            If String.IsNullOrEmpty(MenuTrigger.Tag) Then
                FormatTriggersEnabled(Enabled, MenuTrigger.Items.Cast(Of MenuItem))
            Else
                '-------------------------Price Options -------------------------------------------------------
                Select Case Enabled
                    Case OrderBase.EnumOrderPointType.EntryPrice
                        Select Case T
                            ' For entry points the trigger values 53, 63 and 68 to 70 are
                            ' disabled; for stop-loss points 0 and 50 to 56. Target points keep
                            ' all built-in triggers enabled.
                            Case 53, 63, 68 To 70
                                MenuTrigger.IsEnabled = False
                        End Select
                    Case OrderBase.EnumOrderPointType.StopLoss
                        Select Case T
                            Case 0, 50 To 56
                                MenuTrigger.IsEnabled = False
                        End Select
                End Select
            End If

            '--------------------------Add Custom Trigger Triggers Enabled status------------------------------

            If T = 99 Then
                For Each MenuTagAddin As MenuItem In MenuTrigger.Items

                    ' Loads the addin whose GUID matches the child's tag and shows the child only
                    ' if that addin supports the current leg type.
                    A = GetMaster.Applications.Strategy.LoadAddin(GetMaster.Applications.Strategy.StrategyTriggers.FirstOrDefault(Function(p) p IsNot Nothing AndAlso p.UniqueGUID = MenuTagAddin.Tag))

                    MenuTagAddin.IsEnabled = A.Triggers(OrderLegType)
                    MenuTagAddin.Visibility = If(MenuTagAddin.IsEnabled, Visibility.Visible, Visibility.Collapsed)
                Next
            End If

            '----------------------------- Disable the parent if none of its children are visible----------------
            If MenuTrigger.Items.Count > 0 Then
                ' A parent whose children are all hidden is disabled, and the next step collapses
                ' it, so empty groups never show.
                If Not MenuTrigger.Items.Cast(Of MenuItem).Any(Function(mm) mm.Visibility = Visibility.Visible) Then
                    MenuTrigger.IsEnabled = False
                End If
            End If


            '----------------------------- Set Visibility of parent tom true, or if it has no children----------------
            MenuTrigger.Visibility = If(MenuTrigger.IsEnabled, Visibility.Visible, Visibility.Collapsed)
        Next


    End Sub

#End Region


    ''' <summary>
    ''' Menu state is rebuilt only when the menu opens for a different point. Reopening for the same
    ''' point reuses the previous state, which ClearMenuOrigins resets by nulling the target.
    ''' </summary>
    Public Sub ShowOrderLegOptionsMenu(ByVal sender As BracketOrderPricePoint, e As MouseButtonEventArgs)

        If Not OrderLegOptionMenu.PlacementTarget Is sender Then
            ToggleOptionsForPoint(sender)
            ' Refreshes the captions and check marks of the four behavior submenus to match this
            ' point's current settings.
            SetPendingOrderMenu(sender, BracketOrderPricePoint.EnumOrderLegMenuOptions.Relative_To)
            SetPendingOrderMenu(sender, BracketOrderPricePoint.EnumOrderLegMenuOptions.Pending_Behavior)
            SetPendingOrderMenu(sender, BracketOrderPricePoint.EnumOrderLegMenuOptions.Rejection_Behavior)
            SetPendingOrderMenu(sender, BracketOrderPricePoint.EnumOrderLegMenuOptions.Cancellation_Behavior)
            OrderLegOptionMenu.PlacementTarget = sender
        End If
        OrderLegOptionMenu.IsOpen = True

    End Sub

    ''' <summary>
    ''' Same caching as the leg option menu: filtering runs only when the target point changes.
    ''' </summary>
    Public Sub ShowTriggersMenu(ByVal sender As BracketOrderPricePoint, e As MouseButtonEventArgs)

        If Not TriggerMenu.PlacementTarget Is sender Then
            FormatTriggersEnabled(sender.PricePointType, TriggerMenu.Items.Cast(Of MenuItem))
            TriggerMenu.PlacementTarget = sender
        End If
        TriggerMenu.IsOpen = True

    End Sub

    ''' <summary>
    ''' Show the configuration window for a custom trigger
    ''' </summary>
    ''' <param name="AddinGUID"></param>
    ''' <param name="B"></param>
    ''' <returns>the configured trigger, or Nothing if the user cancelled</returns>
    ''' <remarks></remarks>
    Private Function ShowCustomTriggersEditingInMenuItem(ByVal AddinGUID As String, ByVal B As InputAndAddinReference) As InputAndAddinReference
        Dim AddinInfo As AddinClassInfo = GetMaster.Applications.Strategy.GetAddinClassInfo(AddinClassInfo.EnumAddinType.Trigger, AddinGUID)
        If AddinInfo Is Nothing Then Return Nothing

        If B Is Nothing Then
            B = New InputAndAddinReference(AddinInfo)
        ElseIf B.Addin.UniqueGUID <> AddinGUID Then
            B = New InputAndAddinReference(AddinInfo)
        End If

        Dim ConfigWindow As New TriggerConfigurationWindow
        With ConfigWindow
            .MinWidth = 450
            .MinHeight = 500
            .WindowStyle = WindowStyle.ToolWindow
            .Form.Master = GetMaster
            .ResizeMode = ResizeMode.CanResizeWithGrip
            .Form.SetAddinToConfigure(B)

            Try
                ' Until a dialog has closed once, the window centers on its owner. Afterwards it
                ' reopens at the remembered size and position, and any parse failure falls back to
                ' centering.
                If ConfigWindowPreviousWindowSize = Nothing Then
                    .WindowStartupLocation = WindowStartupLocation.CenterOwner
                Else
                    .WindowStartupLocation = WindowStartupLocation.Manual
                    .Width = Double.Parse(ConfigWindowPreviousWindowSize.Split(","c)(0), CultureInfo.InvariantCulture)
                    .Height = Double.Parse(ConfigWindowPreviousWindowSize.Split(","c)(1), CultureInfo.InvariantCulture)
                    .Top = Double.Parse(ConfigWindowPreviousWindowSize.Split(","c)(2), CultureInfo.InvariantCulture)
                    .Left = Double.Parse(ConfigWindowPreviousWindowSize.Split(","c)(3), CultureInfo.InvariantCulture)
                End If
            Catch ex As Exception
                .WindowStartupLocation = WindowStartupLocation.CenterOwner
            End Try

            Try
                ' Inputs that provide their own UI may raise the minimum size to what they
                ' request; failures keep the 450 by 500 defaults.
                If GetType(IHaveCustomUserInputInterface).IsAssignableFrom(B.Input.GetType) Then
                    Dim Setup As WindowsSetup = CType(B.Input, IHaveCustomUserInputInterface).GetCustomUserInputWindowSetup
                    .MinWidth = Setup.Width
                    .MinHeight = Setup.Height
                End If
            Catch ex As Exception
            End Try
        End With

        ' ShowDialog returns a nullable Boolean, so both False and Nothing count as a cancel and
        ' make the method return Nothing.
        If ConfigWindow.ShowDialog Then
            B = ConfigWindow.CFG.Addin
        Else
            B = Nothing
        End If

        ' Geometry is remembered whether the user accepted or cancelled, so the next dialog
        ' reopens where this one closed.
        ConfigWindowPreviousWindowSize = ConfigWindow.Width.ToString(CultureInfo.InvariantCulture) & "," & ConfigWindow.Height.ToString(CultureInfo.InvariantCulture) & "," & ConfigWindow.Top.ToString(CultureInfo.InvariantCulture) & "," & ConfigWindow.Left.ToString(CultureInfo.InvariantCulture)
        ConfigWindow.Dispose()
        ConfigWindow = Nothing
        Return B
    End Function

    Private Sub TriggerMenu_OnItemClick(sender As Object, e As RoutedEventArgs) Handles TriggerMenu.OnItemClick
        ' A numeric tag is a built-in trigger value: it is applied and any custom trigger is
        ' cleared. Any other tag is an addin GUID, and the point changes only if the config dialog
        ' is accepted.
        Dim Clicked As MenuItemExtended = CType(e.OriginalSource, MenuItemExtended)
        If IsNumeric(Clicked.Tag) Then
            Dim P As BracketOrderPricePoint = CType(TriggerMenu.PlacementTarget, BracketOrderPricePoint)
            P.TriggerType = CInt(Clicked.Tag)
            P.ClearCustomTrigger()
            P = Nothing
        Else
            Dim ReturnedAddinData As InputAndAddinReference = ShowCustomTriggersEditingInMenuItem(CStr(Clicked.Tag), CType(TriggerMenu.PlacementTarget, BracketOrderPricePoint).CustomTrigger)
            If ReturnedAddinData IsNot Nothing Then CType(TriggerMenu.PlacementTarget, BracketOrderPricePoint).SetCustomTrigger(ReturnedAddinData)
        End If
    End Sub

    Private Sub OrderLegOptionMenu_OnItemClick(sender As Object, e As RoutedEventArgs) Handles OrderLegOptionMenu.OnItemClick
        ' sender is the submenu parent whose handler fired, while e.OriginalSource is the clicked
        ' child carrying the chosen enum value. Identity with the stored fields picks the command,
        ' and the submenu is then refreshed so its caption and check mark show the new value.
        If IsNumeric(CType(sender, MenuItemExtended).Tag) Then
            If CType(sender, MenuItemExtended) Is MenuRelativePriceLeg Then
                CType(OrderLegOptionMenu.PlacementTarget, BracketOrderPricePoint).ExecuteComandForRelativeLegSetting(CInt(CType(e.OriginalSource, MenuItemExtended).Tag))
                SetPendingOrderMenu(CType(OrderLegOptionMenu.PlacementTarget, BracketOrderPricePoint), BracketOrderPricePoint.EnumOrderLegMenuOptions.Relative_To)
            ElseIf CType(sender, MenuItemExtended) Is MenuPendingBehavior Then
                CType(OrderLegOptionMenu.PlacementTarget, BracketOrderPricePoint).ExecuteComandPendingOrderBehavior(CInt(CType(e.OriginalSource, MenuItemExtended).Tag))
                SetPendingOrderMenu(CType(OrderLegOptionMenu.PlacementTarget, BracketOrderPricePoint), BracketOrderPricePoint.EnumOrderLegMenuOptions.Pending_Behavior)
            ElseIf CType(sender, MenuItemExtended) Is MenuCancelBehavior Then
                CType(OrderLegOptionMenu.PlacementTarget, BracketOrderPricePoint).ExecuteComandCancelledOrderBehavior(CInt(CType(e.OriginalSource, MenuItemExtended).Tag))
                SetPendingOrderMenu(CType(OrderLegOptionMenu.PlacementTarget, BracketOrderPricePoint), BracketOrderPricePoint.EnumOrderLegMenuOptions.Cancellation_Behavior)
            ElseIf CType(sender, MenuItemExtended) Is MenuRejectBehavior Then
                CType(OrderLegOptionMenu.PlacementTarget, BracketOrderPricePoint).ExecuteComandRejectedOrderBehavior(CInt(CType(e.OriginalSource, MenuItemExtended).Tag))
                SetPendingOrderMenu(CType(OrderLegOptionMenu.PlacementTarget, BracketOrderPricePoint), BracketOrderPricePoint.EnumOrderLegMenuOptions.Rejection_Behavior)
            Else
                ' Top-level items are handled by the point itself, using the sender's own tag as
                ' the command.
                CType(OrderLegOptionMenu.PlacementTarget, BracketOrderPricePoint).ExecuteComand(CInt(CType(sender, MenuItemExtended).Tag))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Relays the point's trail price and trail-by mode as separate event arguments.
    ''' </summary>
    Public Sub TrailByAmount(ByVal sender As BracketOrderPricePoint)
        RaiseEvent OnTrailAmount(sender.PricePointType, sender.TrailPrice, sender.TrailByType, sender)
    End Sub

    Public Sub UpdateTrigger(ByVal sender As BracketOrderPricePoint)
        RaiseEvent OnTriggerUpdate(sender.PricePointType, sender.TriggerType, sender)
    End Sub

    Public Sub ClearPricePoints()
        For Each c As BracketedOrderPlusColumn In Me.ColumnsGrid.Children
            c.ClearPricePoints()
        Next
    End Sub

    ''' <summary>
    ''' Edits the point's existing custom trigger in place; passing its own GUID means
    ''' ShowCustomTriggersEditingInMenuItem reuses the current configuration.
    ''' </summary>
    Public Sub ShowCustomTriggerDialog(ByVal sender As BracketOrderPricePoint, e As MouseButtonEventArgs)

        If sender.CustomTrigger Is Nothing Then
            MessageBox.Show("Custom trigger doesn't exist.")
            Exit Sub
        End If

        Dim ReturnedAddinData As InputAndAddinReference = ShowCustomTriggersEditingInMenuItem(sender.CustomTrigger.Addin.UniqueGUID, sender.CustomTrigger)

        'if the user did not cancel, set the trigger through the point.
        If ReturnedAddinData IsNot Nothing Then
            sender.SetCustomTrigger(ReturnedAddinData)
        End If

    End Sub


    Public Sub SelectionChange(sender As BracketOrderPricePoint)
        RaiseEvent OnSelectionChanged(sender)
    End Sub

    Public Sub UnSelectAll()
        RaiseEvent OnUnSelectAll()
    End Sub

    Public Sub NotifyPointRemoved()
        RaiseEvent OnPointRemoved()
    End Sub

#Region "Toggles the option menu options for the point in question"

    ''' <summary>
    ''' Enables every item, lets ShowPendingOrderOptionsMenu decide for removal and behavior items,
    ''' and then hides disabled items. M is Object, so its property access is late-bound.
    ''' </summary>
    Private Sub ToggleOptionsForPoint(ByVal P As BracketOrderPricePoint)
        Dim LegOption As BracketOrderPricePoint.EnumOrderLegMenuOptions, limiter As OrderBase.EnumOrderPointType = P.Point.PriceGroup, C As Control = Nothing

        '-----------------------------------------Methodology for showing the available options-----------------------
        For Each M As Object In OrderLegOptionMenu.Items
            M.IsEnabled = True
            If Not TypeOf M Is Separator Then

                LegOption = M.Tag

                Select Case LegOption
                    Case BracketOrderPricePoint.EnumOrderLegMenuOptions.Remove,
                        BracketOrderPricePoint.EnumOrderLegMenuOptions.Remove_All,
                        BracketOrderPricePoint.EnumOrderLegMenuOptions.Cancellation_Behavior,
                        BracketOrderPricePoint.EnumOrderLegMenuOptions.Rejection_Behavior,
                        BracketOrderPricePoint.EnumOrderLegMenuOptions.Pending_Behavior,
                        BracketOrderPricePoint.EnumOrderLegMenuOptions.Relative_To

                        M.IsEnabled = ShowPendingOrderOptionsMenu(P, LegOption)
                End Select
            End If

            'make sure we dont show seperators back to back
            If C IsNot Nothing AndAlso TypeOf C Is Separator AndAlso TypeOf M Is Separator Then
                M.IsEnabled = False
            End If

            M.IsHitTestVisible = M.IsEnabled
            ' Hit testing, colour and visibility all follow IsEnabled, so disabled items are both
            ' inert and hidden.
            M.Foreground = If(M.IsEnabled, New SolidColorBrush(Colors.Black), New SolidColorBrush(Colors.Gray))
            M.Visibility = If(M.IsEnabled, Visibility.Visible, Visibility.Collapsed)

            If M.IsEnabled Then
                C = M
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Allow the point first determine if the menu item is available
    ''' </summary>
    ''' <param name="p"></param>
    ''' <param name="MenuOption"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ShowPendingOrderOptionsMenu(p As BracketOrderPricePoint, MenuOption As BracketOrderPricePoint.EnumOrderLegMenuOptions) As Boolean
        Return True
    End Function


    Public Sub NotifyRemovePoint(ItemGUID$)
        RaiseEvent OnNotifyRemovePoint(ItemGUID$)
    End Sub

    ''' <summary>
    ''' Nulling both targets makes the next menu opening rebuild its state, even when it opens for
    ''' the same point.
    ''' </summary>
    Private Sub ClearMenuOrigins()
        OrderLegOptionMenu.PlacementTarget = Nothing
        TriggerMenu.PlacementTarget = Nothing
    End Sub

    ''' <summary>
    ''' Remove the point from the tower as well as all supersubs connected to it
    ''' </summary>
    ''' <param name="ItemGUID$"></param>
    ''' <remarks></remarks>
    Public Sub RemovePoint(ItemGUID$)
        ' Selection and menu origins are cleared first, so nothing still refers to the point while
        ' the columns remove it.
        UnSelectAll()
        ClearMenuOrigins()

        For Each c As BracketedOrderPlusColumn In Me.ColumnsGrid.Children
            c.RemovePoint(ItemGUID)
        Next

    End Sub

    Public Sub RemoveAllOrderlegs()

        For Each c As BracketedOrderPlusColumn In Me.ColumnsGrid.Children
            c.RemoveAllOrderlegs()
        Next

    End Sub

    ''' <summary>
    ''' Returns 0 when the content fits without scrolling, which also avoids dividing by a zero
    ''' scrollable height.
    ''' </summary>
    Public Function GetScrollVerticalPositionAsPercentage() As Decimal

        Return If(Me.ScrollViewBody.ScrollableHeight <= 0, 0, Me.ScrollViewBody.VerticalOffset / Me.ScrollViewBody.ScrollableHeight)

    End Function
    Public Function GetScrollVerticalPosition() As Decimal
        Return If(Me.ScrollViewBody.ScrollableHeight <= 0, 0, Me.ScrollViewBody.VerticalOffset)
    End Function

    ''' <summary>
    ''' The scroll viewer receives a Decimal fraction scaled by ScrollableHeight; errors are
    ''' swallowed so restoring a layout never throws.
    ''' </summary>
    Public Sub SetScrollVerticalPositionByPercentage(Percentage As Decimal)
        Try
            Me.ScrollViewBody.ScrollToVerticalOffset(Me.ScrollViewBody.ScrollableHeight * Percentage)
        Catch : End Try
    End Sub

    Public Sub SetScrollVerticalPosition(e As Decimal)
        Try
            Me.ScrollViewBody.ScrollToVerticalOffset(e)
        Catch : End Try
    End Sub

    ''' <summary>
    ''' Return the point by GUID
    ''' </summary>
    ''' <param name="ItemGUID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPoint(ItemGUID$) As BracketOrderPricePoint
        ' Columns are searched in child order and the first non-Nothing match wins; Nothing comes
        ' back when no column has the GUID.
        Dim T As BracketOrderPricePoint = Nothing
        For Each f In Me.ColumnsGrid.Children
            T = CType(f, BracketedOrderPlusColumn).GetPoint(ItemGUID)
            If Not T Is Nothing Then Exit For
        Next
        Return T
    End Function

    Public Sub DoubleClickMe(sender As BracketOrderPricePoint)
        RaiseEvent OnDoubleClick(sender)
    End Sub

#Region "Tools for Managing incoming stuff"

    ''' <summary>
    ''' Used to decide grouping only: a case-insensitive "market" in the name keeps the trigger at
    ''' the menu's top level.
    ''' </summary>
    Private Function IsItemSupersub(ByVal p As OrderBase.EnumTriggerType) As Boolean
        Return Not p.ToString.ToLower.Contains("market")
    End Function

    ''' <summary>
    ''' Checks run in order, so a name containing both "limit" and "stop" (e.g. stop_limit) goes to
    ''' Stops, and a name matching none of the words goes to Conditionals.
    ''' </summary>
    Private Function GetSupersubGroupName(ByVal p As OrderBase.EnumTriggerType) As String
        Dim S As String = p.ToString.ToLower
        If S.Contains("limit") AndAlso Not S.Contains("stop") Then
            Return "Limits"
        ElseIf S.Contains("stop") Then
            Return "Stops"
        ElseIf S.Contains("trail") Then
            Return "Trails"
        Else
            Return "Conditionals"
        End If
    End Function

#End Region


    ''' <summary>
    ''' Relays a new base price for listeners to rebuild the ladder around.
    ''' </summary>
    Public Sub UpdateTowerWithNewBasePrice(e As Decimal)
        RaiseEvent OnUpdateTowerWithNewBasePrice(e)
    End Sub

#Region "Return Info Regions "

    ''' <summary>
    ''' Storing the submenu in the WithEvents field lets the click handler recognise it by identity
    ''' and lets SetPendingOrderMenu rewrite its caption.
    ''' </summary>
    Private Function FormatRelativePrice() As MenuItemExtended
        MenuRelativePriceLeg = UIHelper.GetListBoxItemByEnum(BracketOrderPricePoint.EnumOrderLegMenuOptions.Relative_To)
        FormatRelativeToMenu(MenuRelativePriceLeg, OrderBase.EnumRelativePriceLegType.Business_Days)
        Return MenuRelativePriceLeg
    End Function

    Private Function FormatCancelBehavior() As MenuItemExtended

        MenuCancelBehavior = UIHelper.GetListBoxItemByEnum(BracketOrderPricePoint.EnumOrderLegMenuOptions.Cancellation_Behavior)
        FormatCancelledOrderMenu(MenuCancelBehavior, OrderBase.EnumCancelledOrderBehavior.Cancel_All)
        Return MenuCancelBehavior

    End Function
    Private Function FormatPendingBehavior() As MenuItemExtended
        MenuPendingBehavior = UIHelper.GetListBoxItemByEnum(BracketOrderPricePoint.EnumOrderLegMenuOptions.Pending_Behavior)
        FormatPendingOrderMenu(MenuPendingBehavior, OrderBase.EnumPendingOrderBehavior.None)
        Return MenuPendingBehavior
    End Function
    Private Function FormatRejectBehavior() As MenuItemExtended
        MenuRejectBehavior = UIHelper.GetListBoxItemByEnum(BracketOrderPricePoint.EnumOrderLegMenuOptions.Rejection_Behavior)
        FormatRejectedOrderMenu(MenuRejectBehavior, OrderBase.EnumRejectedOrderBehavior.None)
        Return MenuRejectBehavior
    End Function

    ''' <summary>
    ''' Set the Pending or Cancelled Order options
    ''' </summary>
    ''' <param name="p"></param>
    ''' <remarks></remarks>
    Private Sub SetPendingOrderMenu(ByVal P As BracketOrderPricePoint, MenuOption As BracketOrderPricePoint.EnumOrderLegMenuOptions)
        ' Each case rewrites the submenu caption with the point's current value, underscores
        ' turned into spaces (e.g. Business_Days shows "Price Relative To...(Business Days)"), and
        ' keeps that value's integer for the check mark.
        Dim O As MenuItemExtended = Nothing, I As Integer
        Select Case MenuOption
            Case BracketOrderPricePoint.EnumOrderLegMenuOptions.Relative_To
                MenuRelativePriceLeg.Content = String.Format("Price Relative To...({0})", P.Point.RelativePriceLegType.ToString.Replace("_", " "))
                O = MenuRelativePriceLeg
                I = P.Point.RelativePriceLegType

            Case BracketOrderPricePoint.EnumOrderLegMenuOptions.Pending_Behavior
                MenuPendingBehavior.Content = String.Format("Pending Behavior...({0})", P.Point.PendingOrderBehavior.ToString.Replace("_", " "))
                O = MenuPendingBehavior
                I = P.Point.PendingOrderBehavior

            Case BracketOrderPricePoint.EnumOrderLegMenuOptions.Cancellation_Behavior
                MenuCancelBehavior.Content = String.Format("Cancellation Behavior...({0})", P.Point.CancelledOrderBehavior.ToString.Replace("_", " "))
                O = MenuCancelBehavior
                I = P.Point.CancelledOrderBehavior

            Case BracketOrderPricePoint.EnumOrderLegMenuOptions.Rejection_Behavior
                MenuRejectBehavior.Content = String.Format("Rejection Behavior...({0})", P.Point.RejectedOrderBehavior.ToString.Replace("_", " "))
                O = MenuRejectBehavior
                I = P.Point.RejectedOrderBehavior

        End Select

        SetCheckedMarkOnOrderMenu(O, I)

    End Sub

    ''' <summary>
    ''' The parameter shadows the field of the same name. Children whose integer tag equals P are
    ''' checked and all others unchecked, so the current value is the one marked.
    ''' </summary>
    Private Sub SetCheckedMarkOnOrderMenu(ByVal MenuRelativePriceLeg As MenuItemExtended, ByVal P As Integer)

        For Each L As MenuItem In MenuRelativePriceLeg.Items
            L.IsChecked = (CInt(L.Tag) = P)
        Next

    End Sub

#End Region


End Class
