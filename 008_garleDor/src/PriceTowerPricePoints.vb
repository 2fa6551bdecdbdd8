' Holds an ordered list of price points grouped as entry, stop or target, and answers questions
' about them: which point is each group's primary leg, how far stop and target sit from the entry,
' whether any leg trails, and how trigger types map to follow-price and price-type values. List
' order matters. The first point of a group is treated as its primary leg, and later points with a
' positive price are treated as secondary legs. The Entry, Stop and Target properties cache that
' first point, and Load and RemoveAllMarked reset the cache. Bulk operations such as shifting,
' zeroing, marking and quantity updates are passed down to each point in turn.
Imports garleDor.Abstracts

<Serializable()>
Public NotInheritable Class PriceTowerPricePoints
    Inherits BaseAbstract


#Region "EVENTS"
    ''' <summary>
    ''' Raised by SetAllTempPricesToZero only after every point has been zeroed, so handlers see the
    ''' finished state.
    ''' </summary>
    Public Event OnSetAllTempPricesToZero()
    ''' <summary>
    ''' Raised by SetAllPricesToZero after every point has been zeroed.
    ''' </summary>
    Public Event OnSetAllPointsToZero()
#End Region
#Region "VARS"

#End Region
#Region "PROPS"


    ''' <summary>
    ''' The single store for all points. Its order decides which point is primary in each group and
    ''' which entries MarkAllPrimaryLevelDuplicatesForRemoval keeps.
    ''' </summary>
    Public Property Items As New List(Of PriceTowerPricePoint)

#End Region
#Region "DIFFERENT ORDER METHOD STUFF"

    Friend Function GetOrderLegTypeIndex(ByVal p As PriceTowerPricePoint) As Integer

        ' Only points in p's group with a price above zero are counted, so the result is p's
        ' position among the visible legs of its group, or -1 when p has a zero price or is not in
        ' Items. Example: group prices 0, 10, 12 filter to [10, 12]; the 12 point gives 1 and the
        ' 0 point gives -1.
        Return Items.Where(Function(o) o.PriceGroup = p.PriceGroup AndAlso o.Price > 0).ToList.IndexOf(p)


    End Function
    Friend Function IsSecondaryOrderLeg(ByVal p As PriceTowerPricePoint) As Boolean

        ' Index 0 is the primary leg and -1 means not a visible leg, so only positions 1 and up
        ' count as secondary.
        Return GetOrderLegTypeIndex(p) > 0
    End Function

    Friend Function HasAnySecondaryOrderLeg() As Boolean
        ' True as soon as one point belongs to a group holding two or more positive-price points;
        ' that point itself need not be priced.
        Return Items.Where(AddressOf HasSecondaryOrderLeg).Any
    End Function
    Friend Function HasSecondaryOrderLeg(ByVal p As PriceTowerPricePoint) As Boolean
        Return HasSecondaryOrderLeg(p.PriceGroup)
    End Function
    Friend Function HasSecondaryOrderLeg(ByVal t As OrderBase.EnumOrderPointType) As Boolean
        ' Counts the positive-price points of the group; two or more means a secondary leg exists.
        Return Items.Where(Function(o) o.PriceGroup = t AndAlso o.Price > 0).ToList.Count > 1
    End Function
#End Region
#Region "PERSISTENCE"

    Public Overrides Function Save() As XElement
        'no need to save other non order price points. should be added as needed.
        Dim root = MyBase.Save
        ' Only points whose IsFullyValidOrder is true are written, each as a child of the base
        ' element, so other points do not survive a save and load round trip.
        For Each pricePoint In Items
            If pricePoint.IsFullyValidOrder Then
                root.Add(pricePoint.Save)
            End If
        Next


        Return root
    End Function
    Public Overrides Sub Load(ByVal e As XElement)
        ' Caches are cleared before loading so Entry, Stop and Target are looked up again in the
        ' new list rather than returning points from the old one.
        Items.Clear()
        _Stop = Nothing
        _Entry = Nothing
        _Target = Nothing

        MyBase.Load(e)

        ' Every child element of e becomes a point, in document order, which keeps the
        ' primary-first ordering that Save wrote.
        If Not IsNothing(e) Then
            e.Elements.ToList.ForEach(Sub(o)
                                          Items.Add(New PriceTowerPricePoint(o))
                                      End Sub)
        End If
    End Sub
#End Region
#Region "PRICEPOINT RELATED"
    Public Function GetFirstPrimaryPricePoint(ByVal e As OrderBase.EnumOrderPointType) As PriceTowerPricePoint

        ' Takes the first point of the group whatever its price, so a zero-price point can be
        ' returned; Nothing when the group is empty.
        Return Items.Where(Function(r) r.PriceGroup = e).FirstOrDefault


    End Function

    Public Function GetPricePointCount(ByVal e As OrderBase.EnumOrderPointType) As Integer


        Return Items.Where(Function(r) r.PriceGroup = e).Count


    End Function
    Public Function GetPricePointVisibleCount(ByVal e As OrderBase.EnumOrderPointType) As Integer


        ' Unlike GetPricePointCount, zero-price points are left out, and HasStop, HasEntry and
        ' HasTarget rely on this.
        Return Items.Where(Function(r) r.PriceGroup = e AndAlso r.Price > 0).Count


    End Function

#End Region
#Region "ENTRY/STOP/TARGET"

    ''' <summary>
    ''' Caches for the first point of each group. They are filled on first access by the matching
    ''' property and emptied by Load and RemoveAllMarked, not when Items is edited directly.
    ''' </summary>
    Private _Stop As PriceTowerPricePoint
    Private _Entry As PriceTowerPricePoint
    Private _Target As PriceTowerPricePoint


    Public ReadOnly Property [Stop] As PriceTowerPricePoint
        Get
            ' When the group has no point, a fresh zero-price placeholder is returned and not
            ' cached. The next read searches again and yields a new object, and changes made to a
            ' placeholder are not kept in Items.
            If IsNothing(_Stop) Then
                _Stop = GetFirstPrimaryPricePoint(OrderBase.EnumOrderPointType.Stop)
                If IsNothing(_Stop) Then
                    Return New PriceTowerPricePoint(0, OrderBase.EnumOrderPointType.Stop)
                End If
            End If
            Return _Stop
        End Get

    End Property
    Public ReadOnly Property Entry As PriceTowerPricePoint
        Get
            If IsNothing(_Entry) Then
                _Entry = GetFirstPrimaryPricePoint(OrderBase.EnumOrderPointType.Entry)
                If IsNothing(_Entry) Then
                    Return New PriceTowerPricePoint(0, OrderBase.EnumOrderPointType.Entry)
                End If
            End If
            Return _Entry
        End Get
    End Property
    Public ReadOnly Property Target As PriceTowerPricePoint
        Get
            If IsNothing(_Target) Then
                _Target = GetFirstPrimaryPricePoint(OrderBase.EnumOrderPointType.Target)
                If IsNothing(_Target) Then
                    Return New PriceTowerPricePoint(0, OrderBase.EnumOrderPointType.Target)
                End If
            End If
            Return _Target
        End Get
    End Property

    Public Function HasStop() As Boolean


        ' Counts any stop with a positive price, not just the cached [Stop]. This can be true
        ' while [Stop].Price is zero, when a later stop point is priced.
        Return GetPricePointVisibleCount(OrderBase.EnumOrderPointType.Stop) > 0


    End Function
    Friend Function HasEntry() As Boolean


        Return GetPricePointVisibleCount(OrderBase.EnumOrderPointType.Entry) > 0


    End Function
    Friend Function HasTarget() As Boolean


        Return GetPricePointVisibleCount(OrderBase.EnumOrderPointType.Target) > 0


    End Function
    Friend Function HasPCTGain() As Boolean


        ' And evaluates both sides, so both the Entry and Target caches get filled even when the
        ' entry is unpriced.
        Return Entry.Price > 0 And Target.Price > 0


    End Function
    Friend Function HasPCTLoss() As Boolean


        Return Entry.Price > 0 And [Stop].Price > 0


    End Function
    Friend Sub ShiftPricesByDifference(ByVal diff As Decimal)
        ' Delegates to each point; the cached points are the same objects, so they see the shifted
        ' prices.
        Items.ForEach(Sub(p)
                          p.ShiftPricesByDifference(diff)
                      End Sub)

    End Sub
#End Region
#Region "TRAILS RELATED"
    Public Function GettrailingOptionBasedOnType(ByVal e As OrderBase.EnumOrderPointType) As PriceTowerTrailingOptions
        ' Values other than Entry, Stop and Target fall through and return Nothing, so callers
        ' must check.
        Select Case e
            Case OrderBase.EnumOrderPointType.Entry
                Return Entry.Trail
            Case OrderBase.EnumOrderPointType.Stop
                Return [Stop].Trail
            Case OrderBase.EnumOrderPointType.Target
                Return Target.Trail
        End Select
        Return Nothing
    End Function
#End Region
#Region "TRAILS RELATED"
    Friend Function TrailsAnyAuto() As Boolean

        ' Reading the three properties may fill their caches as a side effect; OrElse stops at the
        ' first auto-trailing leg.
        Return TrailsAuto(Entry.Trail.TriggerType) OrElse TrailsAuto([Stop].Trail.TriggerType) OrElse TrailsAuto(Target.Trail.TriggerType)
    End Function

    Friend Overloads Function GetStopDifference() As Decimal


        ' Stop minus entry. Example: entry 100 and stop 95 give -5; a target of 110 through
        ' GetTargetDiffernce gives 10. The sign shows which side of the entry the price lies on.
        Return GetPriceToEntryDifference([Stop].Price)

    End Function
    Friend Overloads Function GetTargetDiffernce() As Decimal

        Return GetPriceToEntryDifference(Target.Price)

    End Function
    Friend Overloads Function GetPriceToEntryDifference(ByVal e As Decimal) As Decimal

        Return e - Entry.Price

    End Function
    Friend Overloads Function GetPCTGain() As Decimal


        ' Entry is the base price. A missing entry or target passes zero; HasPCTGain tells whether
        ' both are positive.
        Return MarketMath.PercentageChange(Entry.Price, Target.Price)

    End Function
    Friend Overloads Function GetPCTLoss() As Decimal


        Return MarketMath.PercentageChange(Entry.Price, [Stop].Price)

    End Function

    Friend Function TrailsAuto(ByVal e As OrderBase.EnumTriggerType) As Boolean

        ' These trigger helpers forward to the shared functions on PriceTowerTrailingOptions
        ' without using any list state.
        Return PriceTowerTrailingOptions.TrailsAuto(e)
    End Function
    Friend Function Trails(ByVal e As OrderBase.EnumTriggerType) As Boolean

        Return PriceTowerTrailingOptions.Trails(e)
    End Function
    Friend Function IsSpecialLimitType(ByVal e As OrderBase.EnumTriggerType) As Boolean
        Return PriceTowerTrailingOptions.IsSpecialLimitType(e)
    End Function

    Friend Function IsSpecialStopType(ByVal e As OrderBase.EnumTriggerType) As Boolean
        Return PriceTowerTrailingOptions.IsSpecialStopType(e)
    End Function

    Friend Function ConvertToFollowPrice(ByVal e As OrderBase.EnumTriggerType) As OrderBase.EnumConditionFollowPrice
        ' Matching is on the lower-cased enum member name, checked in the order ask, bid, last,
        ' mid, and the first hit wins. A name containing both "bid" and "ask" gives Ask, and
        ' renaming members changes the result.
        Dim s As String = e.ToString.ToLower

        If s.Contains("ask") Then
            Return OrderBase.EnumConditionFollowPrice.Ask
        ElseIf s.Contains("bid") Then
            Return OrderBase.EnumConditionFollowPrice.Bid
        ElseIf s.Contains("last") Then
            Return OrderBase.EnumConditionFollowPrice.Last
        ElseIf s.Contains("mid") Then
            Return OrderBase.EnumConditionFollowPrice.Mid
        End If
        Return OrderBase.EnumConditionFollowPrice.NotSpecified

    End Function
    Public Function TrailsWithConditions(ByVal e As OrderBase.EnumTriggerType) As Boolean

        ' Needs both "than" in the member name and Trails(e). And evaluates Trails even when the
        ' name test fails.
        Return e.ToString.ToLower.Contains("than") And Trails(e)
    End Function
    Friend Function ConvertTrail(ByVal e As OrderBase.EnumTriggerType) As OrderBase.EnumPriceType
        ' Any trailing trigger becomes Trailing; everything else, including special limit or stop
        ' triggers, becomes plain Limit.
        If Trails(e) Then
            Return OrderBase.EnumPriceType.Trailing
        End If
        Return OrderBase.EnumPriceType.Limit
    End Function
    Friend Function ConvertSpecialLimit(ByVal e As OrderBase.EnumTriggerType) As OrderBase.EnumPriceType


        ' Maps trade-conditioned limit triggers to their IfTrade price types; any other trigger
        ' falls back to Limit.
        Select Case e


            Case OrderBase.EnumTriggerType.LimitTrigger1MarketTradeLT
                Return OrderBase.EnumPriceType.IfTrade_LTrade


            Case OrderBase.EnumTriggerType.LimitTrigger1MarketTradeGTEq
                Return OrderBase.EnumPriceType.IfTrade_GTorEqTrade

            Case OrderBase.EnumTriggerType.LimitTrigger1MarketTradeGT
                Return OrderBase.EnumPriceType.IfTrade_GTrade


            Case OrderBase.EnumTriggerType.LimitTrigger1MarketTradeEq
                Return OrderBase.EnumPriceType.IfTrade_ETrade

            Case OrderBase.EnumTriggerType.LimitTrigger1MarketTradeLessOrEqual
                Return OrderBase.EnumPriceType.IfTrade_LTorEqTrade

            Case OrderBase.EnumTriggerType.LimitTrigger1MarketTradeNEq
                Return OrderBase.EnumPriceType.IfTrade_NETrade

            Case OrderBase.EnumTriggerType.LimitEmbededCondTrade
                Return OrderBase.EnumPriceType.IfTrade


            Case Else
                Return OrderBase.EnumPriceType.Limit
        End Select
    End Function

    Friend Function ConvertSpecialStop(ByVal e As OrderBase.EnumTriggerType) As OrderBase.EnumPriceType

        ' Maps each conditional stop trigger to the matching StopTouched price type; unmatched
        ' triggers, including the limit ones, fall back to Limit.
        Select Case e

            Case OrderBase.EnumTriggerType.ConditionalPriceTrailIfTouchedAuto
                Return OrderBase.EnumPriceType.StopTouchedTrailAuto
            Case OrderBase.EnumTriggerType.ConditionalPriceStopIfTouchedBracket
                Return OrderBase.EnumPriceType.StopTouchedBracket


            Case OrderBase.EnumTriggerType.ConditionalPriceStopIfTouchedGTLast
                Return OrderBase.EnumPriceType.StopTouchedIfGTLast
            Case OrderBase.EnumTriggerType.ConditionalPriceStopIfTouchedLTLast
                Return OrderBase.EnumPriceType.StopTouchedIfLTLast

            Case OrderBase.EnumTriggerType.ConditionalPriceStopIfTouchedGTBid
                Return OrderBase.EnumPriceType.StopTouchedIfGTBid
            Case OrderBase.EnumTriggerType.ConditionalPriceStopIfTouchedLTBid
                Return OrderBase.EnumPriceType.StopTouchedIfLTBid


            Case OrderBase.EnumTriggerType.ConditionalPriceStopIfTouchedGTAsk
                Return OrderBase.EnumPriceType.StopTouchedIfGTAsk
            Case OrderBase.EnumTriggerType.ConditionalPriceStopIfTouchedLTAsk
                Return OrderBase.EnumPriceType.StopTouchedIfLTAsk

            Case OrderBase.EnumTriggerType.ConditionalPriceStopIfTouchedGTMid
                Return OrderBase.EnumPriceType.StopTouchedIfGTMid
            Case OrderBase.EnumTriggerType.ConditionalPriceStopIfTouchedLTMid
                Return OrderBase.EnumPriceType.StopTouchedIfLTMid

            Case OrderBase.EnumTriggerType.ConditionalPriceStopIfTouchedGTTrade
                Return OrderBase.EnumPriceType.StopTouchedIfGTTrade
            Case OrderBase.EnumTriggerType.ConditionalPriceStopIfTouchedLTTrade
                Return OrderBase.EnumPriceType.StopTouchedIfLTTrade


            Case OrderBase.EnumTriggerType.ConditionalPriceStopIfTouchedLTEqTrade

                Return OrderBase.EnumPriceType.StopTouchedIfLTorEqTrade


            Case OrderBase.EnumTriggerType.LimitEmbededCondStop
                Return OrderBase.EnumPriceType.StopTouching

            Case Else
                Return OrderBase.EnumPriceType.Limit
        End Select
    End Function


    Friend Function HasTrails() As Boolean

        ' AndAlso binds tighter than OrElse, so this reads as (entry trails and priced) or (stop
        ' trails and priced) or (target trails and priced). A trail on a zero-price point does not
        ' count.
        Return Entry.Trail.HasTrails AndAlso Entry.Price > 0 OrElse [Stop].Trail.HasTrails AndAlso [Stop].Price > 0 OrElse Target.Trail.HasTrails AndAlso Target.Price > 0


    End Function
#End Region
#Region "DELETION RELATED"
    Friend Sub SetAllPricesToZero()
        ' _Items is the backing field of Items, so this is the same list; the event fires only
        ' after every point is zeroed.
        _Items.ForEach(Sub(o)
                           o.SetAllPricesToZero()
                       End Sub)
        RaiseEvent OnSetAllPointsToZero()
    End Sub

    Friend Sub SetAllTempPricesToZero()
        ' Same pattern for temp prices, followed by its own event.
        _Items.ForEach(Sub(o)
                           o.SetAllTempPricesToZero()
                       End Sub)
        RaiseEvent OnSetAllTempPricesToZero()
    End Sub


#End Region
#Region "LINKING RELATED"
    Friend Function CanLinkAny_Obsolete() As Boolean

        ' True when an entry exists together with at least one of stop or target.
        Return CanLinkEntry() AndAlso (CanLinkStop() OrElse CanLinkTarget())

    End Function

    Friend Function CanLinkStop() As Boolean
        Return HasStop() 'should only check if has stop- skip evaluation IMO


    End Function


    Friend Function CanLinkTarget() As Boolean
        Return HasTarget() 'should only check if has target- skip evaluation IMO


    End Function
    Friend Function CanLinkEntry() As Boolean
        Return HasEntry() 'should only check if has entry- skip evaluation IMO

    End Function
#End Region
#Region "MISC"
    ''' <summary>
    ''' Same as the decimal overload, using the point's Price.
    ''' </summary>
    Public Overloads Function GetPriceToEntryDifference(ByVal p As PriceTowerPricePoint) As Decimal
        Return GetPriceToEntryDifference(p.Price)
    End Function
    Public Overloads Sub UpdateQuantity(ByVal e As Integer, ByVal Synced As Boolean)
        ' The same quantity and Synced flag go to every point.
        Items.ForEach(Sub(p)

                          p.UpdateQuantity(e, Synced)

                      End Sub)


    End Sub
    Public Function GetFirstGlobalPointWithQuantity() As PriceTowerPricePoint

        Dim p As PriceTowerPricePoint = Nothing
        ' Returns the first non-Nothing answer in list order. When no point has one, p is still
        ' Nothing from the last call and Nothing is returned.
        For Each pointGroup In Items
            p = pointGroup.GetFirstGlobalPointWithQuantity


            If Not IsNothing(p) Then
                Return p
            End If
        Next
        Return p
    End Function


#End Region
#Region "DEEP SHIT"


    Public Sub RemoveAllMarked()


        ' Caches are dropped first because a cached point may be among those removed.
        _Entry = Nothing
        _Target = Nothing
        _Stop = Nothing

        Try

            ' Iterates a copy of Items so removing from the list does not break the enumeration,
            ' and Nothing entries are skipped. Any exception from the removal is swallowed, which
            ' leaves the remaining marked points in place.
            Items.ToList.Where(Function(x) Not IsNothing(x) AndAlso x.MarkedForRemoval).ToList.ForEach(AddressOf Items.Remove)

        Catch ex As Exception

        End Try

        ' Then each remaining point removes its own marked children.
        Items.ToList.ForEach(Sub(p)
                                 p.RemoveAllMarked()
                             End Sub)
    End Sub

    Public Sub MarkAllForRemoval()
        ' Only marks the points; nothing leaves Items until RemoveAllMarked runs.
        Items.ForEach(Sub(p)
                          p.MarkForRemoval()
                      End Sub)
    End Sub
    Public Sub MoveTempPriceToPrice()
        Items.ForEach(Sub(p)
                          p.MoveTempPriceToPrice()
                      End Sub)
    End Sub
    Public Sub MovePriceToTempPrice()
        Items.ForEach(Sub(p)
                          p.MovePriceToTempPrice()
                      End Sub)
    End Sub

    Public Function GetDeepValidOrderLegCount() As Integer
        ' Sum of each point's own count.
        Return Items.Sum(Function(p) p.GetDeepValidOrderLegCount())
    End Function

    Public Function GetAllValidPrices() As List(Of Decimal)

        ' One list is shared and each point appends its prices to it, so the result follows Items
        ' order.
        Dim l As New List(Of Decimal)
        Items.ForEach(Sub(p)
                          p.GetAllValidPrices(l)
                      End Sub)
        Return l
    End Function

    Public Sub UnMarkAllForRemoval()
        Items.ForEach(Sub(p)
                          p.UnMarkAllForRemoval()
                      End Sub)
    End Sub
    Public Sub MarkAllPrimaryLevelDuplicatesForRemoval()
        ' Keeps positions 0, 1 and 2 and marks the rest; with five items, those at positions 3 and
        ' 4 are marked. IndexOf finds the first occurrence, so a point listed twice is judged by
        ' its earliest position.
        Items.Where(Function(p) Items.IndexOf(p) > 2).ToList.ForEach(Sub(p)
                                                                         p.MarkedForRemoval = True
                                                                     End Sub)
    End Sub

#End Region
#Region "MARKET CONDITIONS"
    Public Sub SyncWithConditions(ByVal c As Dictionary(Of String, MarketConditionSettingReference))
        ' An empty dictionary leaves every point untouched. Otherwise each point syncs against the
        ' same dictionary, iterated over a copy of Items.
        If c.Count = 0 Then
            Return
        End If
        Items.ToList.ForEach(Sub(p)
                                 p.SyncWithConditions(c)
                             End Sub)
    End Sub
#End Region
End Class
