Imports garleDor.Abstracts

''' <summary>
''' One order leg on the price tower: its group (entry, stop, target), price, quantity, trigger
''' and trail (Trail), leg behaviours, and the contingent or parallel legs placed under it
''' (Orders). Order_Price_Tower turns each priced point into an order leg, its Orders into the
''' leg's child orders.
''' </summary>
<Serializable()>
Public NotInheritable Class PriceTowerPricePoint
    Inherits BaseAbstract

    Public Sub New()
    End Sub

    ''' <summary>
    ''' A new point made on the tower: it still takes its quantity from the form (RequiresFormDatSync).
    ''' A stop starts as a stop market order, the other groups as plain limits at the point's price.
    ''' </summary>
    Public Sub New(ByVal Price As Decimal, ByVal PriceGroup As OrderBase.EnumOrderPointType)
        Me.Price = Price
        Me.PriceGroup = PriceGroup
        Trail.TriggerType = If(PriceGroup = OrderBase.EnumOrderPointType.Stop, OrderBase.EnumTriggerType.StopMarket, OrderBase.EnumTriggerType.None)
        _RequiresFormDatSync = True
    End Sub

    Public Sub New(ByVal e As XElement)
        Load(e)
    End Sub

#Region "PROPS"

    Public Property Price As Decimal
    Public Property PriceGroup As OrderBase.EnumOrderPointType
    Public Property orderedQuantity As Decimal
    Public Property IsContingentParallel As Boolean
    Public Property CancelledOrderBehavior As OrderBase.EnumCancelledOrderBehavior
    Public Property PendingOrderBehavior As OrderBase.EnumPendingOrderBehavior
    Public Property RejectedOrderBehavior As OrderBase.EnumRejectedOrderBehavior
    Public Property RelativePriceLegType As OrderBase.EnumRelativePriceLegType
    ''' <summary>The form's quantity is written into this point when the quantities are synced.</summary>
    Public Property SyncOrderInformation As Boolean = True
    ''' <summary>Whether strategies are set for this point (Order_Price_Tower keeps them in its Conditions).</summary>
    Public Property StratgeiesExist As Boolean
    Public Property Trail As New PriceTowerTrailingOptions
    ''' <summary>The contingent (IsContingentParallel False) and parallel legs under this point.</summary>
    Public Property Orders As New List(Of PriceTowerPricePoint)

    ''' <summary>The leg follows the fill of the leg it is linked to; kept in Trail.</summary>
    Public Property IsLinked As Boolean
        Get
            Return Trail.Linked
        End Get
        Set(value As Boolean)
            Trail.Linked = value
        End Set
    End Property

    ''' <summary>The price held while the tower is rebuilt around a new base price.</summary>
    Friend Property TempPrice As Decimal

    ''' <summary>Set by the point's visual while it is the selected leg; a quantity typed then goes to this point.</summary>
    <NonSerialized()> Friend IsSelected As Boolean

    Private _RequiresFormDatSync As Boolean
    ''' <summary>True for a point made on the tower until it has taken the form's data (SyncFromGlobal).</summary>
    Public ReadOnly Property RequiresFormDatSync As Boolean
        Get
            Return _RequiresFormDatSync
        End Get
    End Property

    Public ReadOnly Property Title As String
        Get
            Return String.Format("{0} @ {1}", PriceGroup.ToString.Replace("_", " "), Price)
        End Get
    End Property

    Public Function HasOrders() As Boolean
        Return Orders.Count > 0
    End Function

    ''' <summary>A point becomes an order leg when it has a price and a quantity and is not being removed.</summary>
    Public Function IsFullyValidOrder() As Boolean
        Return Price > 0 AndAlso orderedQuantity > 0 AndAlso Not MarkedForRemoval
    End Function

    ''' <summary>The key of the point's strategies in the form's Conditions.</summary>
    Public Shared Function GetStratgeyKeyID(ByVal p As PriceTowerPricePoint) As String
        Return p.ItemGUID
    End Function

#End Region
#Region "PERSISTENCE"

    Public Overrides Function Save() As XElement
        Dim e = MyBase.Save
        Trail.SaveToByKey(e, "Trail")
        If HasOrders() Then
            Dim o = CreateNew("Orders")
            Orders.ForEach(Sub(p) o.Add(p.Save))
            e.Add(o)
        End If
        Return e
    End Function

    Public Overrides Sub Load(ByVal e As XElement)
        MyBase.Load(e)
        If e Is Nothing Then Exit Sub
        Trail.LoadByKey(e, "Trail")
        Orders.Clear()
        If e.Element("Orders") IsNot Nothing Then
            For Each o In e.Element("Orders").Elements
                Orders.Add(New PriceTowerPricePoint(o))
            Next
        End If
    End Sub

#End Region
#Region "PRICES"

    ''' <summary>Moves a priced point and its priced legs by diff; unpriced points stay at 0.</summary>
    Friend Sub ShiftPricesByDifference(ByVal diff As Decimal)
        If Price > 0 Then Price += diff
        Orders.ForEach(Sub(p) p.ShiftPricesByDifference(diff))
    End Sub

    Friend Sub SetAllPricesToZero()
        Price = 0
        Orders.ForEach(Sub(p) p.SetAllPricesToZero())
    End Sub

    Friend Sub SetAllTempPricesToZero()
        TempPrice = 0
        Orders.ForEach(Sub(p) p.SetAllTempPricesToZero())
    End Sub

    Public Sub MoveTempPriceToPrice()
        Price = TempPrice
        Orders.ForEach(Sub(p) p.MoveTempPriceToPrice())
    End Sub

    Public Sub MovePriceToTempPrice()
        TempPrice = Price
        Orders.ForEach(Sub(p) p.MovePriceToTempPrice())
    End Sub

    ''' <summary>Adds the price of this point and of its legs, where they are valid orders, to l.</summary>
    Public Sub GetAllValidPrices(ByVal l As List(Of Decimal))
        If IsFullyValidOrder() Then l.Add(Price)
        Orders.ForEach(Sub(p) p.GetAllValidPrices(l))
    End Sub

    ''' <summary>The order legs this point gives: none when it is not valid, since its legs then go with it.</summary>
    Public Function GetDeepValidOrderLegCount() As Integer
        If Not IsFullyValidOrder() Then Return 0
        Return 1 + Orders.Where(Function(p) p.Price > 0).Sum(Function(p) p.GetDeepValidOrderLegCount())
    End Function

#End Region
#Region "QUANTITY"

    ''' <summary>
    ''' With the quantities synced every point that syncs takes e; otherwise only the selected point.
    ''' </summary>
    Public Sub UpdateQuantity(ByVal e As Integer, ByVal Synced As Boolean)
        If (Synced AndAlso SyncOrderInformation) OrElse IsSelected Then orderedQuantity = e
        Orders.ForEach(Sub(p) p.UpdateQuantity(e, Synced))
    End Sub

    ''' <summary>The first point, this one or a leg under it, that syncs with the form and has a quantity.</summary>
    Public Function GetFirstGlobalPointWithQuantity() As PriceTowerPricePoint
        If SyncOrderInformation AndAlso orderedQuantity > 0 Then Return Me
        For Each p In Orders
            Dim g = p.GetFirstGlobalPointWithQuantity
            If g IsNot Nothing Then Return g
        Next
        Return Nothing
    End Function

    ''' <summary>Takes the quantity of the form's synced point p (none: left to the caller).</summary>
    Public Sub SyncFromGlobal(ByVal p As PriceTowerPricePoint)
        If p IsNot Nothing AndAlso p IsNot Me Then orderedQuantity = p.orderedQuantity
        _RequiresFormDatSync = False
    End Sub

#End Region
#Region "REMOVAL"

    Public Sub RemoveAllMarked()
        Orders.RemoveAll(Function(p) p.MarkedForRemoval)
        Orders.ForEach(Sub(p) p.RemoveAllMarked())
    End Sub

    Public Sub UnMarkAllForRemoval()
        MarkedForRemoval = False
        Orders.ForEach(Sub(p) p.UnMarkAllForRemoval())
    End Sub

    ''' <summary>Whether p is this point or one of the legs under it.</summary>
    Friend Function Contains(ByVal p As PriceTowerPricePoint) As Boolean
        Return p Is Me OrElse Orders.Any(Function(o) o.Contains(p))
    End Function

#End Region
#Region "MARKET CONDITIONS"

    Public Sub SyncWithConditions(ByVal c As Dictionary(Of String, MarketConditionSettingReference))
        Dim key = GetStratgeyKeyID(Me)
        StratgeiesExist = c.ContainsKey(key) AndAlso c(key) IsNot Nothing AndAlso c(key).Strategy IsNot Nothing AndAlso c(key).Strategy.HasEnabledConditions
        Orders.ForEach(Sub(p) p.SyncWithConditions(c))
    End Sub

#End Region

End Class
