Imports System.Windows.Threading
Imports garleDor.Abstracts

''' <summary>
''' The price tower of Order_Price_Tower: a price ladder around BasePrice (PriceScale above and
''' below, one row per Increment, Precision decimals), on which the order legs of PricePoints
''' stand. It hosts a BracketOrderPlusTower and hands its events on. A click on a ladder row sets
''' the entry, target or stop at that price.
''' </summary>
Public NotInheritable Class PriceTowerControl
    Inherits UserControl
    Implements IDisposable

    Public Enum EnumPriceDisplayMode
        ''' <summary>The legs show their prices.</summary>
        Normal
        ''' <summary>The legs show their distance from the base price: a robot places the model relative to the market.</summary>
        RobotOrderModel
    End Enum

    Public Event BeforeUpdate()
    Public Event AfterUpdate()
    Public Event OnPriceSelection(ByVal A As PriceTowerPricePoint)
    Public Event OnTriggerChanged()
    Public Event OnTrailValueChanged()
    Public Event OnFormChanged()
    Public Event OnPriceChanged()
    Public Event OnBeforeUnSelectAll()
    Public Event OnUnSelectAll()
    Public Event OnSelectionChanged(ByVal A As BracketOrderPricePoint)
    Public Event OnPointRegistered(ByVal A As BracketOrderPricePoint)
    Public Event OnBeforeRemove(ByVal A As BracketOrderPricePoint)
    Public Event OnDoubleClick(ByVal A As BracketOrderPricePoint)

    Private WithEvents PlusTower As New BracketOrderPlusTower
    Private WithEvents LadderMenu As New ContextMenu
    Private ReadOnly _PricePoints As New PriceTowerPricePoints
    Private _PriceDisplayMode As EnumPriceDisplayMode
    Private _Updating As Boolean
    Private _Disposed As Boolean
    Private _CenteredOn As Decimal
    Private _PendingLayout As XElement

    Public Sub New()
        Content = PlusTower
        PlusTower.InitGrid()
        EnsurePrimaryPoints()
    End Sub

#Region "Properties"

    Public ReadOnly Property PricePoints As PriceTowerPricePoints
        Get
            Return _PricePoints
        End Get
    End Property

    Public Property BasePrice As Decimal
    ''' <summary>The price step between two rows.</summary>
    Public Property Increment As Decimal = 0.01D
    ''' <summary>How far the ladder reaches above and below the base price.</summary>
    Public Property PriceScale As Decimal = 1D
    ''' <summary>The decimals of the ladder's prices.</summary>
    Public Property Precision As Integer = 2
    Public Property IsLoading As Boolean

    Public Property PriceDisplayMode As EnumPriceDisplayMode
        Get
            Return _PriceDisplayMode
        End Get
        Set(value As EnumPriceDisplayMode)
            _PriceDisplayMode = value
            ForEachColumn(Sub(c)
                              c.PriceDisplayMode = value
                              c.UpdateBasedOnGridChange()
                          End Sub)
        End Set
    End Property

    ''' <summary>The ladder can be rebuilt: shown, not loading, not already updating.</summary>
    Public ReadOnly Property CanUpdate As Boolean
        Get
            Return IsLoaded AndAlso Not IsLoading AndAlso Not _Updating AndAlso Not _Disposed
        End Get
    End Property

#End Region

#Region "Ladder"

    ''' <summary>
    ''' Rebuilds the ladder and puts the legs on it. BeforeUpdate lets the form hand in Increment,
    ''' Precision and PriceScale first; AfterUpdate follows.
    ''' </summary>
    Public Sub Update()
        If _Disposed OrElse IsLoading OrElse _Updating Then Exit Sub
        _Updating = True
        Try
            RaiseEvent BeforeUpdate()
            PlusTower.Increment = If(Increment > 0, Increment, 0.01D)
            PlusTower.ItemsSource = BuildLadder()
            ForEachColumn(Sub(c) c.BasePrice = BasePrice)
            PlusTower.SyncOrderInformation(PricePoints)
            ' The legs are placed once the ladder's rows have been laid out.
            Dispatcher.BeginInvoke(DispatcherPriority.Loaded, New Action(AddressOf AfterLayout))
        Finally
            _Updating = False
        End Try
        RaiseEvent AfterUpdate()
    End Sub

    ''' <summary>
    ''' The rows, highest price first, from BasePrice + PriceScale down to BasePrice - PriceScale,
    ''' widened to the price of every order leg and kept above zero. No base price and no legs: no rows.
    ''' </summary>
    Private Function BuildLadder() As List(Of PriceTowerItem)
        Dim l As New List(Of PriceTowerItem)
        Dim inc = PlusTower.Increment
        Dim digits = Math.Max(0, Math.Min(Precision, 28))
        Dim Prices = PricePoints.GetAllValidPrices
        Dim Center = If(BasePrice > 0, BasePrice, If(Prices.Count > 0, Prices(0), 0D))
        If Center <= 0 Then Return l

        Dim Top = Math.Max(Center + PriceScale, If(Prices.Count > 0, Prices.Max, Center))
        Dim Bottom = Math.Min(Center - PriceScale, If(Prices.Count > 0, Prices.Min, Center))
        Top = Math.Ceiling(Top / inc) * inc
        Bottom = Math.Max(inc, Math.Floor(Bottom / inc) * inc)

        Dim p = Top
        While p >= Bottom
            Dim r = Math.Round(p, digits)
            If l.Count = 0 OrElse l(l.Count - 1).Price <> r Then l.Add(New PriceTowerItem(r))
            p -= inc
        End While
        Return l
    End Function

    ''' <summary>Places the legs, restores a loaded scroll position or scrolls to a new base price.</summary>
    Private Sub AfterLayout()
        If _Disposed Then Exit Sub
        PlusTower.UpdateBasedOnGridChange()
        If _PendingLayout IsNot Nothing Then
            PlusTower.LoadLayout(_PendingLayout)
            _PendingLayout = Nothing
            _CenteredOn = BasePrice
        ElseIf BasePrice > 0 AndAlso BasePrice <> _CenteredOn Then
            Dim Rows = CType(PlusTower.ItemsSource, List(Of PriceTowerItem))
            If Rows IsNot Nothing AndAlso Rows.Count > 1 Then
                Dim Index = Rows.FindIndex(Function(r) r.Price <= BasePrice)
                If Index >= 0 Then PlusTower.CurrentScrollPositionByPercentage = Index / (Rows.Count - 1)
            End If
            _CenteredOn = BasePrice
        End If
    End Sub

    ''' <summary>A click on a row offers to set the entry, target or stop at its price.</summary>
    Private Sub PriceGrid_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles PlusTower.MouseLeftButtonUp
        Dim f = TryCast(e.OriginalSource, FrameworkElement)
        If f Is Nothing OrElse Not TypeOf f.DataContext Is PriceTowerItem Then Exit Sub
        Dim Price = DirectCast(f.DataContext, PriceTowerItem).Price
        LadderMenu.Items.Clear()
        For Each g In {OrderBase.EnumOrderPointType.Entry, OrderBase.EnumOrderPointType.Target, OrderBase.EnumOrderPointType.Stop}
            Dim m As New MenuItem With {.Header = String.Format("{0} @ {1}", If(g = OrderBase.EnumOrderPointType.Stop, "Stop Loss", g.ToString), Price), .Tag = g}
            Dim Group = g
            AddHandler m.Click, Sub() PlacePrimary(Group, Price)
            LadderMenu.Items.Add(m)
        Next
        LadderMenu.PlacementTarget = f
        LadderMenu.IsOpen = True
    End Sub

    ''' <summary>Moves the first leg of the group to Price, showing it if it had no price, and selects it.</summary>
    Private Sub PlacePrimary(ByVal Group As OrderBase.EnumOrderPointType, ByVal Price As Decimal)
        Dim p = PricePoints.GetFirstPrimaryPricePoint(Group)
        If p Is Nothing Then
            p = New PriceTowerPricePoint(0, Group)
            PricePoints.Items.Add(p)
        End If
        p.Price = Price
        PlusTower.SyncOrderInformation(PricePoints)
        ' The placed leg becomes the selected one, so the form's quantity and strategies apply to it.
        Dim b = PlusTower.GetPoint(p.ItemGUID)
        If b IsNot Nothing AndAlso Not b.Selected Then
            PlusTower.UnSelectAll()
            b.Selected = True
            PlusTower.SelectionChange(b)
        End If
        RaiseEvent OnPriceSelection(p)
    End Sub

    Public Sub UpdatePL(ByVal PL As BracketOrderPlusPL)
        PlusTower.UpdatePL(PL)
    End Sub

#End Region

#Region "Legs"

    ''' <summary>The tower always holds an entry, a target and a stop; they are shown once priced.</summary>
    Private Sub EnsurePrimaryPoints()
        For Each g In {OrderBase.EnumOrderPointType.Entry, OrderBase.EnumOrderPointType.Target, OrderBase.EnumOrderPointType.Stop}
            If PricePoints.GetPricePointCount(g) = 0 Then PricePoints.Items.Add(New PriceTowerPricePoint(0, g))
        Next
    End Sub

    ''' <summary>Removes every leg and starts again from an empty entry, target and stop.</summary>
    Public Sub ClearFormData()
        PlusTower.ClearPricePoints()
        PricePoints.MarkAllForRemoval()
        PricePoints.RemoveAllMarked()
        EnsurePrimaryPoints()
    End Sub

    ''' <summary>After a layout is loaded: shows the loaded legs, without reporting a change of the form.</summary>
    Public Sub SyncOrderInformationForLoadingOnly()
        EnsurePrimaryPoints()
        PlusTower.SyncOrderInformation(PricePoints)
    End Sub

    Private Sub ForEachColumn(ByVal a As Action(Of BracketedOrderPlusColumn))
        For Each c As BracketedOrderPlusColumn In PlusTower.ColumnsGrid.Children
            a(c)
        Next
    End Sub

#End Region

#Region "BracketOrderPlusTower events"

    Private Sub PlusTower_OnRegisterPoint(b As BracketOrderPricePoint, ParentPoint As PriceTowerPricePoint) Handles PlusTower.OnRegisterPoint
        RaiseEvent OnPointRegistered(b)
    End Sub

    Private Sub PlusTower_OnUnRegisterPoint(b As BracketOrderPricePoint) Handles PlusTower.OnUnRegisterPoint
        RaiseEvent OnBeforeRemove(b)
        b.Point.MarkForRemoval()
    End Sub

    Private Sub PlusTower_OnPointRemoved() Handles PlusTower.OnPointRemoved
        PricePoints.RemoveAllMarked()
        EnsurePrimaryPoints()
        RaiseEvent OnFormChanged()
        RaiseEvent OnPriceChanged()
    End Sub

    Private Sub PlusTower_OnUpdatePointAddRemove() Handles PlusTower.OnUpdatePointAddRemove
        RaiseEvent OnFormChanged()
        RaiseEvent OnPriceChanged()
    End Sub

    Private Sub PlusTower_OnUpdatePrice(b As BracketOrderPricePoint) Handles PlusTower.OnUpdatePrice
        RaiseEvent OnFormChanged()
        RaiseEvent OnPriceChanged()
    End Sub

    Private Sub PlusTower_OnTrailAmount(e As OrderBase.EnumOrderPointType, p As Double, t As OrderBaseSupersub.EnumTrailByType, b As BracketOrderPricePoint) Handles PlusTower.OnTrailAmount
        RaiseEvent OnTrailValueChanged()
    End Sub

    Private Sub PlusTower_OnTriggerUpdate(e As OrderBase.EnumOrderPointType, t As OrderBase.EnumTriggerType, b As BracketOrderPricePoint) Handles PlusTower.OnTriggerUpdate
        RaiseEvent OnTriggerChanged()
    End Sub

    Private Sub PlusTower_OnSelectionChanged(b As BracketOrderPricePoint) Handles PlusTower.OnSelectionChanged
        RaiseEvent OnSelectionChanged(b)
    End Sub

    Private Sub PlusTower_OnUnSelectAll() Handles PlusTower.OnUnSelectAll
        RaiseEvent OnBeforeUnSelectAll()
        ForEachColumn(Sub(c) c.UnSelectAll())
        RaiseEvent OnUnSelectAll()
    End Sub

    Private Sub PlusTower_OnDoubleClick(b As BracketOrderPricePoint) Handles PlusTower.OnDoubleClick
        RaiseEvent OnDoubleClick(b)
    End Sub

    Private Sub PlusTower_OnUpdateTowerWithNewBasePrice(e As Decimal) Handles PlusTower.OnUpdateTowerWithNewBasePrice
        BasePrice = e
        Update()
    End Sub

#End Region

#Region "Layout"

    ''' <summary>The scroll position is restored once the ladder is built again.</summary>
    Public Sub LoadLayout(ByVal e As XElement)
        _PendingLayout = e
    End Sub

    Public Sub SaveLayout(ByVal e As XElement)
        PlusTower.SaveLayout(e)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _Disposed Then Exit Sub
        _Disposed = True
        PlusTower.Dispose()
    End Sub

#End Region

End Class
