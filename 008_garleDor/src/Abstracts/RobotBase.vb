Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Namespace Abstracts
    ''' <summary>
    ''' The common part of the robot tree: the root, its groups and their robots. Each level holds
    ''' its settings, market conditions, status and performance counters (a group or the root sums
    ''' its children's), and passes the operations (online, offline, dock, reset ...) down the tree.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class RobotBase
        Inherits BaseAbstract

        ''' <summary>Ordered: a status counts as better than those before it.</summary>
        Public Enum EnumRobotStatus
            ''' <summary>
            ''' The numeric order is what makes one status better than another, because
            ''' GetCountAtStatusBetter compares with &gt;=. Inserting a value between two others
            ''' changes what every "or better" count includes. For example, Trade_Pending (2) counts
            ''' robots at 2 and 3.
            ''' </summary>
            Offline = 0
            Online = 1
            Trade_Pending = 2
            Trading = 3
        End Enum

        ''' <summary>
        ''' Raised by every RobotStatus assignment, with the item itself as the argument, so one
        ''' handler can serve many items.
        ''' </summary>
        Public Event OnObjectStateChanged(r As RobotBase)
        ''' <summary>
        ''' Raised only through the protected NotifyBeforePlacedOnline, so derived classes choose
        ''' when it fires.
        ''' </summary>
        Public Event OnBeforePlacedOnline()
        ''' <summary>
        ''' Raised at each level as a gain or trade notification climbs the tree, so a listener on a
        ''' group also hears its robots' changes.
        ''' </summary>
        Public Event OnPerformanceMetricChange()

        ''' <summary>
        ''' Not kept by serialization, so a deserialized item has no parent and its gain and trade
        ''' notifications stop at itself until Parent is assigned again.
        ''' </summary>
        <NonSerialized()> Friend Parent As RobotBase
        Friend Locked As Boolean
        ''' <summary>
        ''' Cleared by MarkAsClean.
        ''' </summary>
        Friend MarkForOrderProcessing As Boolean
        Friend IsSelected As Boolean

        Private _Title As String
        Public Overridable Property Title As String
            Get
                Return _Title
            End Get
            Set(value As String)
                _Title = value
                NotifyChange("Title")
            End Set
        End Property

        ''' <summary>
        ''' Every new item starts Offline until an operation changes it.
        ''' </summary>
        Private _RobotStatus As EnumRobotStatus = EnumRobotStatus.Offline
        <Display(AutoGenerateField:=False)>
        Public Property RobotStatus As EnumRobotStatus
            Get
                Return _RobotStatus
            End Get
            Set(value As EnumRobotStatus)
                ' The setter notifies even when the value is unchanged.
                _RobotStatus = value
                NotifyChange("RobotStatus")
                ' Only robots report to the root, and only when they are attached to one. A
                ' group's or the root's own status change is not sent on.
                If IsRobot() AndAlso Root IsNot Nothing Then Root.NotifyStatus(Me)
                ' This is raised last, so handlers see the root already informed.
                NotifyObjectStateChanged()
            End Set
        End Property

        ''' <summary>A docked robot keeps its status when its orders are answered.</summary>
        <Display(AutoGenerateField:=False)>
        Public Property Docked As Boolean

        Public Function IsDocked() As Boolean
            Return Docked
        End Function

        Public Property OverridesGlobalConfiguration As Boolean
        Public Property OverridesLocalConfiguration As Boolean
        Public Property RequiresMarketConditions As Boolean
        ''' <summary>
        ''' Defaults to True, unlike the other flags.
        ''' </summary>
        Public Property SupportsConditionFromOrderQuote As Boolean = True

        ''' <summary>
        ''' Save and Load use this field directly, so an override of SettingsGlobal does not change
        ''' what is stored.
        ''' </summary>
        Private _SettingsGlobal As New RobotGlobalConfiguration
        Public Overridable ReadOnly Property SettingsGlobal As RobotGlobalConfiguration
            Get
                Return _SettingsGlobal
            End Get
        End Property

        ''' <summary>
        ''' The settings and market objects are created once per item and are filled in place by
        ''' Load, so references to them stay valid.
        ''' </summary>
        Public ReadOnly Property SettingsGroup As New RobotGroupConfiguration
        Public ReadOnly Property SettingsLocal As New RobotLocalConfiguration
        Public ReadOnly Property MarketConditions As New MarketCondition

        Public Function IsRobot() As Boolean
            ' Also true for any class derived from Robot.
            Return TypeOf Me Is Robot
        End Function

        Public Function IsGroup() As Boolean
            Return TypeOf Me Is RobotGroup
        End Function

        Public Function IsRoot() As Boolean
            Return TypeOf Me Is RobotGroupRoot
        End Function

        ''' <summary>Only a robot trades, from its model order.</summary>
        Public Function RequiresModelOrder() As Boolean
            Return IsRobot()
        End Function

        ''' <summary>
        ''' A robot's own limits, or the global ones for a group or the root: the gain reached the
        ''' profit above or fell to the loss below (zero means no limit).
        ''' </summary>
        Public Function ProfitOrLossGoalsMet() As Boolean
            ' The cast gives both branches of If the common type RobotConfigurationBase.
            ' SettingsGlobal is overridable, so s can be Nothing.
            Dim s As RobotConfigurationBase = If(IsRobot(), CType(SettingsLocal, RobotConfigurationBase), SettingsGlobal)
            If s Is Nothing Then Return False
            ' For example, with Above 500 and Below -200, a gain of 510 or -250 meets a goal and
            ' -150 does not. If Above is 0, there is no upper limit.
            Return (s.StopTradingWhenProfitAbove <> 0 AndAlso Gain >= s.StopTradingWhenProfitAbove) OrElse
                   (s.StopTradingWhenProfitBelow <> 0 AndAlso Gain <= s.StopTradingWhenProfitBelow)
        End Function

        Private _Gain As Decimal
        Public Overridable Property Gain As Decimal
            Get
                Return _Gain
            End Get
            Set(value As Decimal)
                _Gain = value
                ' Setting the gain notifies this item and then each ancestor in turn.
                NotifyGainChange()
            End Set
        End Property

        ''' <summary>
        ''' The four counters share NotifyTradesChange, so a change to any one of them announces all
        ''' four names.
        ''' </summary>
        Private _EnteringTrades, _ExitingTrades, _FailedTrades, _SuccessfulTrades As Integer
        Public Overridable Property EnteringTrades As Integer
            Get
                Return _EnteringTrades
            End Get
            Set(value As Integer)
                _EnteringTrades = value
                NotifyTradesChange()
            End Set
        End Property

        Public Overridable Property ExitingTrades As Integer
            Get
                Return _ExitingTrades
            End Get
            Set(value As Integer)
                _ExitingTrades = value
                NotifyTradesChange()
            End Set
        End Property

        Public Overridable Property FailedTrades As Integer
            Get
                Return _FailedTrades
            End Get
            Set(value As Integer)
                _FailedTrades = value
                NotifyTradesChange()
            End Set
        End Property

        Public Overridable Property SuccessfulTrades As Integer
            Get
                Return _SuccessfulTrades
            End Get
            Set(value As Integer)
                _SuccessfulTrades = value
                NotifyTradesChange()
            End Set
        End Property

        ''' <summary>Trades booked today (the count of an earlier day is no longer today's).</summary>
        Public Property DayTrades As Integer
        Public Property DayTradesDate As Date

        Public Overridable ReadOnly Property NumberOfDayTrades As Integer
            Get
                ' Compares with Today at midnight, so the stored date must carry no time of day.
                ' For example, 3 trades dated yesterday read as 0.
                Return If(DayTradesDate = Today, DayTrades, 0)
            End Get
        End Property

        Public Sub NotifyGainChange()
            NotifyChange("Gain")
            RaiseEvent OnPerformanceMetricChange()
            ' The recursion ends at the item whose Parent is Nothing, normally the root.
            If Parent IsNot Nothing Then Parent.NotifyGainChange()
        End Sub

        Public Sub NotifyTradesChange()
            NotifyChange("EnteringTrades")
            NotifyChange("ExitingTrades")
            NotifyChange("FailedTrades")
            NotifyChange("SuccessfulTrades")
            RaiseEvent OnPerformanceMetricChange()
            If Parent IsNot Nothing Then Parent.NotifyTradesChange()
        End Sub

        Public Sub NotifyObjectStateChanged()
            RaiseEvent OnObjectStateChanged(Me)
        End Sub

        Protected Sub NotifyBeforePlacedOnline()
            RaiseEvent OnBeforePlacedOnline()
        End Sub

        ''' <summary>Fills Errors. It raises no state change: the activity view validates on every state change.</summary>
        Public Sub Validate()
            ' The result of IsValid is discarded; only its side effect on Errors matters.
            IsValid()
        End Sub

        ''' <summary>The robots under this item (a robot is its own).</summary>
        Private Function GetRobots() As IEnumerable(Of Robot)
            ' A robot yields a one-element array of itself.
            If TypeOf Me Is Robot Then Return {CType(Me, Robot)}
            ' Nothing entries in a group are skipped. ToList takes a snapshot, so later changes to
            ' Items do not affect a count in progress.
            If TypeOf Me Is RobotGroup Then Return CType(Me, RobotGroup).Items.Where(Function(r) r IsNot Nothing).ToList
            ' The root asks each group for its robots and flattens the lists into one.
            If TypeOf Me Is RobotGroupRoot Then Return CType(Me, RobotGroupRoot).Items.Where(Function(g) g IsNot Nothing).SelectMany(Function(g) g.GetRobots).ToList
            ' Any other type has no robots and counts zero.
            Return New List(Of Robot)
        End Function

        Public Function GetRobotsCount(s As EnumRobotStatus) As Integer
            ' For example, three robots at Online, Online and Trading give 2 for Online.
            Return GetRobots.Count(Function(r) r.RobotStatus = s)
        End Function

        ''' <summary>Robots at status s or a better one: Trade_Pending counts pending and trading robots.</summary>
        Public Function GetCountAtStatusBetter(s As EnumRobotStatus) As Integer
            ' With the same three robots, Trade_Pending gives 1 and Online gives 3.
            Return GetRobots.Count(Function(r) r.RobotStatus >= s)
        End Function

        ''' <summary>Clears the processing marks and the settings' run-time counters.</summary>
        Friend Overridable Sub MarkAsClean()
            MarkForOrderProcessing = False
            ' The null-conditional call covers an override of SettingsGlobal that returns Nothing.
            ' SettingsLocal is not cleaned here.
            SettingsGlobal?.Clean()
            SettingsGroup.Clean()
        End Sub

        Friend Overridable Sub Remove()
            ' Only a RobotGroup parent removes the item. Parent itself is left set.
            If TypeOf Parent Is RobotGroup Then CType(Parent, RobotGroup).Items.Remove(Me)
        End Sub

        ''' <summary>
        ''' Root is what the RobotStatus setter reports a robot's status to. Each level implements
        ''' the operations below for itself and the items under it.
        ''' </summary>
        Friend MustOverride ReadOnly Property Root As RobotGroupRoot
        Friend MustOverride Sub Reset()
        Friend MustOverride Sub ResetByUI()
        Friend MustOverride Sub Dock()
        Friend MustOverride Sub UnDock()
        Friend MustOverride Sub ClosePosition()
        Friend MustOverride Sub ClosePositionManually()
        Friend MustOverride Sub Trigger()
        Friend MustOverride Sub [Resume]()
        Friend MustOverride Sub Pause()
        Friend MustOverride Sub PlaceOnline()
        Friend MustOverride Sub PlaceOnlineByUI()
        Friend MustOverride Sub TakeOffline()
        Friend MustOverride Sub TakeOfflineByUI()
        Friend MustOverride Sub ResetPerformanceMetrics()
        Friend MustOverride Sub Add()
        Friend MustOverride Sub Add(e As RobotBase)

        ''' <summary>The item's own values, with its settings and market conditions as children.</summary>
        Public Overrides Function Save() As XElement
            Dim e = MyBase.Save
            ' These keys must match the ones Load reads.
            SaveToByKey(e, "SettingsGlobal", _SettingsGlobal.Save)
            SaveToByKey(e, "SettingsGroup", SettingsGroup.Save)
            SaveToByKey(e, "SettingsLocal", SettingsLocal.Save)
            SaveToByKey(e, "MarketConditions", MarketConditions.Save)
            Return e
        End Function

        Public Overrides Sub Load(e As XElement)
            MyBase.Load(e)
            ' MyBase.Load still runs when e is Nothing; only the children are skipped.
            If e Is Nothing Then Exit Sub
            _SettingsGlobal.LoadByKey(e, "SettingsGlobal")
            SettingsGroup.LoadByKey(e, "SettingsGroup")
            SettingsLocal.LoadByKey(e, "SettingsLocal")
            MarketConditions.LoadByKey(e, "MarketConditions")
        End Sub

    End Class
End Namespace
