Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Namespace Abstracts
    ''' <summary>
    ''' A trading robot: a model order placed (as a copy) whenever its conditions hold while it is
    ''' online, the fills of its entering and exiting orders, and its win and loss accounting.
    ''' </summary>
    <Serializable()>
    <Bindable(True)>
    Public NotInheritable Class Robot
        Inherits RobotBase
        Implements Interfaces.ISupportExtendedVoiceMessage

        Public Enum EnumOrderEnterExistStyle
            EnteringAndExiting
            EnteringOnly
            ExitingOnly
        End Enum

        Public Sub New()
        End Sub

        Public Sub New(t As String)
            Title = t
        End Sub

        Public Sub New(e As XElement)
            Load(e)
        End Sub

        <Display(AutoGenerateField:=False)>
        Public Property Order As New Order
        Private _OrderAccountID As String
        ''' <summary>The account its orders went to; before its first order, its model order's (none: "").</summary>
        <Display(AutoGenerateField:=False)>
        Public Property OrderAccountID As String
            Get
                Return If(_OrderAccountID, If(Order.accountID, ""))
            End Get
            Set(value As String)
                _OrderAccountID = value
            End Set
        End Property
        ''' <summary>The order model form's layout as it was last shown for this robot (the form builds the order from it).</summary>
        <Display(AutoGenerateField:=False)>
        Public Property OrderModelLayout As String
        <Display(AutoGenerateField:=False)>
        Public Property OrderEnterExitStyle As EnumOrderEnterExistStyle
        <Display(AutoGenerateField:=False)>
        Public Property LastTradeTime As Date
        <Display(AutoGenerateField:=False)>
        Public Property OrphanedTrades As Integer
        <Display(AutoGenerateField:=False)>
        Public Property OrdersEntering As New List(Of OrderList)
        <Display(AutoGenerateField:=False)>
        Public Property OrdersExiting As New List(Of OrderList)
        Friend IsClosingPosition As Boolean
        Friend IsPaused As Boolean

        ''' <summary>Priority times its index: the smaller, the earlier the robot is chosen.</summary>
        Public ReadOnly Property Rank As Decimal
            Get
                Return CDec(SettingsLocal.Priority) * SettingsLocal.Priority_Index
            End Get
        End Property

        Friend Overrides ReadOnly Property Root As RobotGroupRoot
            Get
                Return If(Parent Is Nothing, Nothing, Parent.Root)
            End Get
        End Property

        Public Overrides ReadOnly Property SettingsGlobal As RobotGlobalConfiguration
            Get
                Return If(Parent Is Nothing, MyBase.SettingsGlobal, Parent.SettingsGlobal)
            End Get
        End Property

        Public Function LocalParentSettingDoOverride() As Boolean
            Return TypeOf Parent Is RobotGroup AndAlso Parent.OverridesLocalConfiguration
        End Function

        Public Sub ApplyRulesFromGroup()
            If TypeOf Parent Is RobotGroup Then CType(Parent, RobotGroup).ApplyRulesFromGroup(Me)
        End Sub

        Public Sub TimeStamp()
            LastTradeTime = Now
        End Sub

        Public Function IsOffline() As Boolean
            Return RobotStatus = EnumRobotStatus.Offline
        End Function

        ''' <summary>
        ''' Marked by the last pass, online and not paused, within its trades per day and past the
        ''' time between trades.
        ''' </summary>
        Public Function IsTradingCandidate() As Boolean
            With SettingsLocal
                Return MarkForOrderProcessing AndAlso RobotStatus = EnumRobotStatus.Online AndAlso Not IsPaused AndAlso
                       (.MaxNoOfTradesPerDay = 0 OrElse NumberOfDayTrades < .MaxNoOfTradesPerDay) AndAlso
                       LastTradeTime.AddMinutes(.MinTimeBetweenTrades) <= Now
            End With
        End Function

        ''' <summary>Its model order, with what its group gives it (the symbol), must be valid; the order's problems are the robot's.</summary>
        Public Overrides Function IsValid() As Boolean
            Errors.Clear()
            ApplyRulesFromGroup()
            If Not Order.IsValid Then Errors.Add(Order.Errors)
            Return Not Errors.HasErrors
        End Function

        Public Function FailedTradeIsExceeeded() As Boolean
            Return SettingsLocal.MaxFailedTrades > 0 AndAlso FailedTrades >= SettingsLocal.MaxFailedTrades
        End Function

        Public Function CanPlaceOnline() As Boolean
            Return RobotStatus = EnumRobotStatus.Offline AndAlso (Root Is Nothing OrElse Root.CanPlaceOnline(Me))
        End Function

        Public Function CanTakeOffline() As Boolean
            Return RobotStatus <> EnumRobotStatus.Offline
        End Function

        Public Function CanUnDock() As Boolean
            Return Docked
        End Function

        Public Function CanReset() As Boolean
            Return RobotStatus <> EnumRobotStatus.Trade_Pending
        End Function

        ''' <summary>Its order was placed: the fills that follow are booked on this order's style and account.</summary>
        Public Sub SetEnterExitOrders(o As Order)
            OrdersEntering.Clear()
            OrdersExiting.Clear()
            IsClosingPosition = False
            OrderAccountID = o.accountID
            If Not o.IsEnteringTrade Then
                OrderEnterExitStyle = EnumOrderEnterExistStyle.ExitingOnly
            ElseIf o.HasOrders Then
                OrderEnterExitStyle = EnumOrderEnterExistStyle.EnteringAndExiting
            Else
                OrderEnterExitStyle = EnumOrderEnterExistStyle.EnteringOnly
            End If
        End Sub

        ''' <summary>A one-sided order style never closes its own trade, so there is no win or loss to book.</summary>
        Public Function IsOrphanByOrderStyle() As Boolean
            Return OrderEnterExitStyle <> EnumOrderEnterExistStyle.EnteringAndExiting
        End Function

        Private Function BookedOrders() As List(Of OrderList)
            Select Case OrderEnterExitStyle
                Case EnumOrderEnterExistStyle.EnteringOnly : Return OrdersEntering
                Case EnumOrderEnterExistStyle.ExitingOnly : Return OrdersExiting
            End Select
            Return If(OrdersEntering.Any AndAlso OrdersExiting.Any, OrdersEntering.Concat(OrdersExiting).ToList, New List(Of OrderList))
        End Function

        ''' <summary>Every fill the style expects is there with its executed price.</summary>
        Public Function CanUpdateWinLossAccounting() As Boolean
            Dim b = BookedOrders()
            Return b.Any AndAlso b.All(Function(o) o.executedPrice > 0)
        End Function

        ''' <summary>A fill is still without its executed price, to be read from the live order list.</summary>
        Public Function RequiresAttachRobotsToRealOrderListToCompleteCycle() As Boolean
            Return OrdersEntering.Concat(OrdersExiting).Any(Function(o) o.executedPrice = 0)
        End Function

        Public Sub IncrementEntringTrade()
            EnteringTrades += 1
        End Sub

        Public Sub IncrementExitingTrade()
            ExitingTrades += 1
        End Sub

        Public Sub IncrementOrphanedTrades()
            OrphanedTrades += 1
        End Sub

        ''' <summary>Books a trade's result: a win above the global winning threshold, else a failure.</summary>
        Public Sub IncrementWinLoss(v As Decimal)
            Gain += v
            If DayTradesDate <> Today Then DayTrades = 0 : DayTradesDate = Today
            DayTrades += 1
            If v > If(SettingsGlobal Is Nothing, 0D, SettingsGlobal.WinningTradeIsGreaterThan) Then
                SuccessfulTrades += 1
            Else
                FailedTrades += 1
            End If
        End Sub

        ''' <summary>Its order is gone from the queue: offline or back online, as the global setting says.</summary>
        Public Sub ProcessPostTradeOrphan()
            If SettingsGlobal IsNot Nothing AndAlso SettingsGlobal.PlaceOrphanedRobotsOffline Then
                TakeOffline()
            Else
                PlaceOnlineByForceOrTakeOffline()
            End If
        End Sub

        ''' <summary>What a robot does when permission for its order was denied or timed out.</summary>
        Public Sub ProcessAction(a As RobotLocalConfiguration.EnumPostTradeActionAutoUse)
            Select Case a
                Case RobotLocalConfiguration.EnumPostTradeActionAutoUse.Take_Offline : TakeOffline()
                Case RobotLocalConfiguration.EnumPostTradeActionAutoUse.Place_Online : PlaceOnlineByForceOrTakeOffline()
                Case RobotLocalConfiguration.EnumPostTradeActionAutoUse.Dock : Dock()
            End Select
        End Sub

        ''' <summary>Back online from any status, unless the root refuses; then offline.</summary>
        Public Sub PlaceOnlineByForceOrTakeOffline()
            If Root Is Nothing OrElse Root.CanPlaceOnline(Me) Then
                NotifyBeforePlacedOnline()
                RobotStatus = EnumRobotStatus.Online
            Else
                TakeOffline()
            End If
        End Sub

        Friend Overrides Sub PlaceOnline()
            NotifyBeforePlacedOnline()
            RobotStatus = EnumRobotStatus.Online
        End Sub

        Friend Overrides Sub PlaceOnlineByUI()
            If CanPlaceOnline() Then PlaceOnline()
        End Sub

        Friend Overrides Sub TakeOffline()
            MarkForOrderProcessing = False
            RobotStatus = EnumRobotStatus.Offline
            If Root IsNot Nothing Then Root.NotifyPlacedOffLine(Me)
        End Sub

        Friend Overrides Sub TakeOfflineByUI()
            TakeOffline()
        End Sub

        ''' <summary>Drops the trade cycle (fills, closing mark) and takes the robot offline.</summary>
        Friend Overrides Sub Reset()
            OrdersEntering.Clear()
            OrdersExiting.Clear()
            IsClosingPosition = False
            TakeOffline()
        End Sub

        Friend Overrides Sub ResetByUI()
            If CanReset() Then Reset()
        End Sub

        Friend Overrides Sub Dock()
            Docked = True
        End Sub

        Friend Overrides Sub UnDock()
            Docked = False
        End Sub

        Friend Overrides Sub Pause()
            IsPaused = True
        End Sub

        Friend Overrides Sub [Resume]()
            IsPaused = False
        End Sub

        ''' <summary>Marks the robot for order processing, as a pass whose conditions held does.</summary>
        Friend Overrides Sub Trigger()
            MarkForOrderProcessing = True
        End Sub

        Friend Overrides Sub ClosePosition()
            IsClosingPosition = True
            If Root IsNot Nothing Then Root.NotifiyClosePosition(Me)
        End Sub

        ''' <summary>Closes the position, then does what the robot's close-position action says.</summary>
        Friend Overrides Sub ClosePositionManually()
            ClosePosition()
            Select Case SettingsLocal.ClosePositionTradeAction
                Case RobotLocalConfiguration.EnumPostTradeAction.Take_Offline : TakeOffline()
                Case RobotLocalConfiguration.EnumPostTradeAction.Place_Online : PlaceOnlineByForceOrTakeOffline()
                Case RobotLocalConfiguration.EnumPostTradeAction.Dock : Dock()
            End Select
        End Sub

        Friend Overrides Sub ResetPerformanceMetrics()
            Gain = 0
            EnteringTrades = 0
            ExitingTrades = 0
            FailedTrades = 0
            SuccessfulTrades = 0
            OrphanedTrades = 0
            DayTrades = 0
        End Sub

        ''' <summary>A new robot beside this one, in its group.</summary>
        Friend Overrides Sub Add()
            If Parent IsNot Nothing Then Parent.Add()
        End Sub

        Friend Overrides Sub Add(e As RobotBase)
            If Parent IsNot Nothing Then Parent.Add(e)
        End Sub

        Public Overrides Function Save() As XElement
            Dim e = MyBase.Save
            SaveToByKey(e, "Order", Order.Save)
            Dim entering = CreateNewByName("OrdersEntering")
            OrdersEntering.ForEach(Sub(o) entering.Add(o.Save))
            Dim exiting = CreateNewByName("OrdersExiting")
            OrdersExiting.ForEach(Sub(o) exiting.Add(o.Save))
            e.Add(entering, exiting)
            Return e
        End Function

        Public Overrides Sub Load(e As XElement)
            MyBase.Load(e)
            If e Is Nothing Then Exit Sub
            If e.Element("Order") IsNot Nothing Then Order.LoadByKey(e, "Order")
            If e.Element("OrdersEntering") IsNot Nothing Then
                OrdersEntering.Clear()
                For Each o In e.Element("OrdersEntering").Elements
                    Dim ol As New OrderList : ol.Load(o) : OrdersEntering.Add(ol)
                Next
            End If
            If e.Element("OrdersExiting") IsNot Nothing Then
                OrdersExiting.Clear()
                For Each o In e.Element("OrdersExiting").Elements
                    Dim ol As New OrderList : ol.Load(o) : OrdersExiting.Add(ol)
                Next
            End If
        End Sub

        Public Function GetExtendedVoiceMessage() As String Implements Interfaces.ISupportExtendedVoiceMessage.GetExtendedVoiceMessage
            Return "Robot " & Title
        End Function

    End Class
End Namespace
