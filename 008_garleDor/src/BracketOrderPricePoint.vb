Imports garleDor.Abstracts
Imports garleDor.Addin

''' <summary>
''' The visual of one order leg (a PriceTowerPricePoint) in a BracketedOrderPlusColumn: trigger,
''' title, trail amount, strategy mark and profit or loss. It is dragged to another price, selected
''' and double clicked, and opens the leg and trigger menus of its BracketOrderPlusTower, which
''' hands these on as events.
''' </summary>
Public NotInheritable Class BracketOrderPricePoint
    Inherits UserControl

    ''' <summary>
    ''' ExecuteComand casts menu integers to these values, so their order must match the menu.
    ''' Relative_To and the three behavior values have no case there; their own ExecuteComand...
    ''' methods handle them.
    ''' </summary>
    Public Enum EnumOrderLegMenuOptions
        Configure_Strategy
        Relative_To
        Pending_Behavior
        Cancellation_Behavior
        Rejection_Behavior
        Add_Contingent_Entry
        Add_Contingent_Target
        Add_Contingent_Stop_Loss
        Add_Parallel_Entry
        Add_Parallel_Target
        Add_Parallel_Stop_Loss
        Remove
        Remove_All
    End Enum

    ''' <summary>
    ''' The visual edits this leg model directly: selection, price, trigger, trail and behaviors are
    ''' all written to it.
    ''' </summary>
    Private ReadOnly _Point As PriceTowerPricePoint
    Private _Selected As Boolean
    ''' <summary>
    ''' Drag state: the pointer Y in the column when the press started, and the leg's top at that
    ''' moment.
    ''' </summary>
    Private _Dragging As Boolean
    Private _DragStartY As Double
    Private _DragStartTop As Double

    Private ReadOnly Body As New Border
    Private ReadOnly TriggerText As New TextBlock
    Private ReadOnly TitleText As New TextBlock
    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind its KeyDown and LostFocus.
    ''' </summary>
    Private WithEvents TrailBox As New TextBox
    Private ReadOnly StrategyMark As New TextBlock
    Private ReadOnly PLText As New TextBlock

    ''' <summary>The nesting level: 0 for a leg of the tower, 1 for a leg under it, and so on.</summary>
    Friend ReadOnly Depth As Integer

    Public Sub New(ByVal Point As PriceTowerPricePoint, ByVal ParentControl As BracketedOrderPlusColumn, ByVal Depth As Integer)
        _Point = Point
        Me.ParentControl = ParentControl
        Me.Depth = Depth
        Height = 20
        ' Each level of nesting indents the leg 16 units and narrows it the same amount. For
        ' example, depth 2 gives left 32 and width 188. From depth 8 on, the width stays at 100
        ' (220 - 128 = 92 is below the floor).
        Canvas.SetLeft(Me, Depth * 16)
        Width = Math.Max(100, 220 - Depth * 16)

        TriggerText.Width = 70
        TriggerText.Margin = New Thickness(4, 0, 4, 0)
        TriggerText.Cursor = Cursors.Hand
        StrategyMark.Text = "S"
        StrategyMark.FontWeight = FontWeights.Bold
        StrategyMark.Margin = New Thickness(2, 0, 2, 0)
        StrategyMark.ToolTip = "Strategies are set for this leg"
        PLText.Margin = New Thickness(2, 0, 4, 0)
        TrailBox.Width = 45
        TrailBox.ToolTip = "Trail amount"

        ' TitleText is added last so LastChildFill gives it the leftover width. The right-docked
        ' elements stack from the right edge in the order added: PLText outermost, then
        ' StrategyMark, then TrailBox.
        Dim Panel As New DockPanel With {.LastChildFill = True}
        DockPanel.SetDock(TriggerText, Dock.Left)
        DockPanel.SetDock(PLText, Dock.Right)
        DockPanel.SetDock(StrategyMark, Dock.Right)
        DockPanel.SetDock(TrailBox, Dock.Right)
        For Each c In New UIElement() {TriggerText, PLText, StrategyMark, TrailBox, TitleText}
            Panel.Children.Add(c)
        Next
        For Each t In New TextBlock() {TriggerText, TitleText, StrategyMark, PLText}
            t.VerticalAlignment = VerticalAlignment.Center
        Next

        Dim GroupColor = GetGroupColor(Point.PriceGroup)
        With Body
            .CornerRadius = New CornerRadius(3)
            ' The background has the border's hue at alpha 60 of 255, a light tint of the group
            ' color.
            .Background = New SolidColorBrush(Color.FromArgb(60, GroupColor.R, GroupColor.G, GroupColor.B))
            .BorderBrush = New SolidColorBrush(GroupColor)
            .BorderThickness = New Thickness(1)
            .Child = Panel
        End With
        Content = Body

        ' The trigger handler marks the press handled. Me_MouseLeftButtonDown then exits, so
        ' clicking the trigger neither selects nor drags the leg.
        AddHandler TriggerText.MouseLeftButtonDown, AddressOf TriggerText_MouseLeftButtonDown
        ' ParentControl is already set here, so the RobotOrderModel display mode takes effect from
        ' the start.
        UpdatePriceTitle()
    End Sub

#Region "Properties"

    Public ReadOnly Property Point As PriceTowerPricePoint
        Get
            Return _Point
        End Get
    End Property

    Public Property ParentControl As BracketedOrderPlusColumn

    Private ReadOnly Property Tower As BracketOrderPlusTower
        Get
            ' This is Nothing while the leg has no column. The mouse and trigger handlers then do
            ' nothing.
            Return ParentControl?.ParentControl
        End Get
    End Property

    Public Property Selected As Boolean
        Get
            Return _Selected
        End Get
        Set(value As Boolean)
            _Selected = value
            ' Writing IsSelected keeps the model's selection in step with the visual.
            Point.IsSelected = value
            Body.BorderThickness = New Thickness(If(value, 2, 1))
            ' When deselected, the border goes back to the group color from the constructor.
            Body.BorderBrush = If(value, Brushes.Black, New SolidColorBrush(GetGroupColor(Point.PriceGroup)))
        End Set
    End Property

    ''' <summary>The top of the leg in its column.</summary>
    Public Property Y As Double
        Get
            Dim t = Canvas.GetTop(Me)
            ' Canvas.GetTop is NaN for a leg never positioned, so it reads as 0.
            Return If(Double.IsNaN(t), 0, t)
        End Get
        Set(value As Double)
            Canvas.SetTop(Me, value)
        End Set
    End Property

    Public Property Price As Decimal
        Get
            Return Point.Price
        End Get
        Set(value As Decimal)
            ' Only the model changes; callers refresh the title themselves.
            Point.Price = value
        End Set
    End Property

    ''' <summary>The leg's group as the trigger menus name it: EntryPrice, StopLoss or Target.</summary>
    Public ReadOnly Property PricePointType As OrderBase.EnumOrderPointType
        Get
            ' For example, a Stop or StopDropDown leg maps to StopLoss. Any group not listed
            ' passes through unchanged.
            Select Case Point.PriceGroup
                Case OrderBase.EnumOrderPointType.Entry
                    Return OrderBase.EnumOrderPointType.EntryPrice
                Case OrderBase.EnumOrderPointType.Stop, OrderBase.EnumOrderPointType.StopDropDown
                    Return OrderBase.EnumOrderPointType.StopLoss
                Case Else
                    Return Point.PriceGroup
            End Select
        End Get
    End Property

    Public Property TriggerType As OrderBase.EnumTriggerType
        Get
            Return Point.Trail.TriggerType
        End Get
        Set(value As OrderBase.EnumTriggerType)
            Point.Trail.TriggerType = value
            ' The title is refreshed before the tower is told, so the tower sees the new text.
            UpdatePriceTitle()
            If Tower IsNot Nothing Then Tower.UpdateTrigger(Me)
        End Set
    End Property

    Public ReadOnly Property CustomTrigger As InputAndAddinReference
        Get
            Return Point.Trail.CustomTrigger
        End Get
    End Property

    Public Property TrailPrice As Double
        Get
            Return Point.Trail.TrailPrice
        End Get
        Set(value As Double)
            Point.Trail.TrailPrice = value
        End Set
    End Property

    Public ReadOnly Property TrailByType As OrderBaseSupersub.EnumTrailByType
        Get
            Return Point.Trail.TrailByType
        End Get
    End Property

#End Region

#Region "Triggers"

    Public Sub ClearCustomTrigger()
        Point.Trail.CustomTrigger = Nothing
        UpdatePriceTitle()
    End Sub

    ''' <summary>An add-in trigger makes the leg a user condition order.</summary>
    Public Sub SetCustomTrigger(ByVal e As InputAndAddinReference)
        ' The add-in trigger is stored first, so the TriggerType setter's title refresh already
        ' shows its title.
        Point.Trail.CustomTrigger = e
        TriggerType = OrderBase.EnumTriggerType.UserCondition
    End Sub

    Private Sub TriggerText_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If Tower Is Nothing Then Exit Sub
        e.Handled = True
        ' The dialog opens only on a double click of a leg with a custom trigger. Every other
        ' click, including a double click without one, opens the triggers menu.
        If e.ClickCount = 2 AndAlso CustomTrigger IsNot Nothing Then
            Tower.ShowCustomTriggerDialog(Me, e)
        Else
            Tower.ShowTriggersMenu(Me, e)
        End If
    End Sub

    Private Sub TrailBox_KeyDown(sender As Object, e As KeyEventArgs) Handles TrailBox.KeyDown
        If e.Key = Key.Enter Then ApplyTrailAmount()
    End Sub

    Private Sub TrailBox_LostFocus(sender As Object, e As RoutedEventArgs) Handles TrailBox.LostFocus
        ApplyTrailAmount()
    End Sub

    Private Sub ApplyTrailAmount()
        Dim d As Double
        ' A value that fails to parse, or is unchanged, stops here. Because of this, the LostFocus
        ' that follows an Enter does not notify the tower a second time.
        If Not Double.TryParse(TrailBox.Text, d) OrElse d = TrailPrice Then Exit Sub
        TrailPrice = d
        If Tower IsNot Nothing Then Tower.TrailByAmount(Me)
    End Sub

#End Region

#Region "Menu commands"

    Public Sub ExecuteComand(ByVal e As Integer)
        Select Case CType(e, EnumOrderLegMenuOptions)
            Case EnumOrderLegMenuOptions.Configure_Strategy
                ' The leg is selected first so the tower opens the strategy for this leg, as a
                ' double click would.
                SelectMe()
                Tower.DoubleClickMe(Me)
            Case EnumOrderLegMenuOptions.Add_Contingent_Entry
                AddLeg(OrderBase.EnumOrderPointType.Entry, False)
            Case EnumOrderLegMenuOptions.Add_Contingent_Target
                AddLeg(OrderBase.EnumOrderPointType.Target, False)
            Case EnumOrderLegMenuOptions.Add_Contingent_Stop_Loss
                AddLeg(OrderBase.EnumOrderPointType.Stop, False)
            Case EnumOrderLegMenuOptions.Add_Parallel_Entry
                AddLeg(OrderBase.EnumOrderPointType.Entry, True)
            Case EnumOrderLegMenuOptions.Add_Parallel_Target
                AddLeg(OrderBase.EnumOrderPointType.Target, True)
            Case EnumOrderLegMenuOptions.Add_Parallel_Stop_Loss
                AddLeg(OrderBase.EnumOrderPointType.Stop, True)
            Case EnumOrderLegMenuOptions.Remove
                ' The tower removes the leg by the model's ItemGUID.
                Tower.RemovePoint(Point.ItemGUID)
            Case EnumOrderLegMenuOptions.Remove_All
                Tower.RemoveAllOrderlegs()
        End Select
    End Sub

    Public Sub ExecuteComandForRelativeLegSetting(ByVal e As Integer)
        ' Each behavior setter stores the chosen menu integer on the model, then has the tower
        ' update the leg.
        Point.RelativePriceLegType = e
        Tower.UpdateTrigger(Me)
    End Sub

    Public Sub ExecuteComandPendingOrderBehavior(ByVal e As Integer)
        Point.PendingOrderBehavior = e
        Tower.UpdateTrigger(Me)
    End Sub

    Public Sub ExecuteComandCancelledOrderBehavior(ByVal e As Integer)
        Point.CancelledOrderBehavior = e
        Tower.UpdateTrigger(Me)
    End Sub

    Public Sub ExecuteComandRejectedOrderBehavior(ByVal e As Integer)
        Point.RejectedOrderBehavior = e
        Tower.UpdateTrigger(Me)
    End Sub

    ''' <summary>
    ''' A contingent leg is placed once this leg fills; a parallel one goes out beside it. Both
    ''' start at this leg's price, under it.
    ''' </summary>
    Private Sub AddLeg(ByVal Group As OrderBase.EnumOrderPointType, ByVal Parallel As Boolean)
        ' The new leg starts at this leg's price and is added to this leg's Orders, making it a
        ' child. The column draws it under this visual, and the tower is told the set of legs
        ' changed.
        Dim p As New PriceTowerPricePoint(Price, Group) With {.IsContingentParallel = Parallel}
        Point.Orders.Add(p)
        ParentControl.AddPoint(p, Me)
        Tower.NotifiyUpdatePointAddRemove()
    End Sub

#End Region

#Region "Mouse"

    Private Sub SelectMe()
        ' An already selected leg is left alone, so SelectionChange does not fire twice. Otherwise
        ' every leg is unselected first, keeping a single selection.
        If Selected OrElse Tower Is Nothing Then Exit Sub
        Tower.UnSelectAll()
        Selected = True
        Tower.SelectionChange(Me)
    End Sub

    Private Sub Me_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' A press already handled by the trigger text stops here.
        If Tower Is Nothing OrElse e.Handled Then Exit Sub
        SelectMe()
        If e.ClickCount = 2 Then
            Tower.DoubleClickMe(Me)
        Else
            _Dragging = True
            ' Positions are taken relative to the column. Capturing the mouse keeps move and
            ' release events coming when the pointer leaves the leg.
            _DragStartY = e.GetPosition(ParentControl).Y
            _DragStartTop = Y
            CaptureMouse()
        End If
        e.Handled = True
    End Sub

    Private Sub Me_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If Not _Dragging Then Exit Sub
        ' The leg follows the pointer's vertical offset. For example, a start top of 100, a press
        ' at 110 and the pointer now at 150 give Y = 140.
        Y = _DragStartTop + e.GetPosition(ParentControl).Y - _DragStartY
    End Sub

    ''' <summary>A drop snaps the leg to the price row under its top edge and takes that price.</summary>
    Private Sub Me_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonUp
        If Not _Dragging Then Exit Sub
        _Dragging = False
        ReleaseMouseCapture()
        ' A move of under 2 units counts as a click. The leg goes back to its start and keeps its
        ' price.
        If Math.Abs(Y - _DragStartTop) < 2 Then
            Y = _DragStartTop
            Exit Sub
        End If
        Dim w = Window.GetWindow(Me)
        If w Is Nothing Then Exit Sub
        ' The tower receives the leg's top-left corner in window coordinates and returns the
        ' snapped Y. The title and the tower's price update follow.
        Y = Tower.GetNormalizedPricePointPosition(Me, TransformToVisual(w).Transform(New Windows.Point(0, 0)))
        UpdatePriceTitle()
        Tower.UpdatePrice(Me)
    End Sub

    Private Sub Me_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseRightButtonUp
        If Tower Is Nothing Then Exit Sub
        e.Handled = True
        ' Marking the release handled keeps it from reaching the column.
        Tower.ShowOrderLegOptionsMenu(Me, e)
    End Sub

#End Region

#Region "Display"

    ''' <summary>
    ''' Shows the leg's group, price (in RobotOrderModel mode its distance from the base price),
    ''' quantity, trigger, trail amount and strategy mark.
    ''' </summary>
    Public Sub UpdatePriceTitle()
        Dim PriceText As String = Point.Price.ToString
        If ParentControl IsNot Nothing AndAlso ParentControl.PriceDisplayMode = PriceTowerControl.EnumPriceDisplayMode.RobotOrderModel Then
            ' For example, a base of 100 and a price of 101.25 show "+1.25". A price below the
            ' base shows its own minus sign.
            Dim d = Point.Price - ParentControl.BasePrice
            PriceText = If(d >= 0, "+", "") & d.ToString
        End If
        ' For example, a parallel Target at 101.25 for 2 reads "|| Target 101.25 x 2".
        TitleText.Text = String.Format("{0}{1} {2} x {3}", If(Point.IsContingentParallel, "|| ", ""), Point.PriceGroup.ToString.Replace("_", " "), PriceText, Point.orderedQuantity)
        ' An add-in trigger's title takes the place of the trigger type name.
        TriggerText.Text = If(Point.Trail.HasCustomtrigger, Point.Trail.CustomTrigger.Title, Point.Trail.TriggerType.ToString.Replace("_", " "))
        TriggerText.ToolTip = TriggerText.Text
        TrailBox.Visibility = UIHelper.ToVisibilityCollasped(Point.Trail.HasTrails)
        TrailBox.Text = Point.Trail.TrailPrice.ToString
        StrategyMark.Visibility = UIHelper.ToVisibilityCollasped(Point.StratgeiesExist)
    End Sub

    Friend Sub SetPL(ByVal Text As String)
        PLText.Text = Text
        ' Empty or Nothing text collapses the profit or loss field.
        PLText.Visibility = UIHelper.ToVisibilityCollasped(Not String.IsNullOrEmpty(Text))
    End Sub

    Private Shared Function GetGroupColor(ByVal e As OrderBase.EnumOrderPointType) As Color
        Select Case e
            Case OrderBase.EnumOrderPointType.Entry
                Return Colors.SteelBlue
            Case OrderBase.EnumOrderPointType.Target
                Return Colors.ForestGreen
            Case Else
                ' Stop, StopDropDown and every other group not named above share this color.
                Return Colors.Firebrick
        End Select
    End Function

#End Region

End Class
