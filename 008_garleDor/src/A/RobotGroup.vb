' Groups trading robots under one container. RobotGroup sends each lifecycle command (dock, pause,
' online/offline, close position, reset) on to its child robots, sums their trade counts and gain,
' and saves them under a "Robots" element. Group settings can force one symbol onto each robot's
' order when the group goes online, and can cap how many robots trade at once; without an override
' it defers to the root container. After a robot finishes an entry, exit or cancel trade, the
' group runs a configured action on the other robots, with flags that block re-entry. RobotProxy
' keeps a serializable snapshot of a robot's identity, parent and priority.
Imports garleDor
Imports garleDor.Abstracts
Imports garleDor.Data.DataContainers
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Namespace Global.A
    <Bindable(False)>
    Friend Class RobotCancelledOrders
        ''' <summary>
        ''' Holds cancelled orders in a plain list; the class is marked not bindable, so it stays
        ''' out of data-bound views.
        ''' </summary>
        Friend RobotOrdersCancelled As New List(Of garleDor.Abstracts.Order)

    End Class
End Namespace

Namespace Abstracts

    <System.Serializable()>
    Public NotInheritable Class RobotProxy

        Friend ItemGUID As String

        Friend ParentItemGUID As String

        Friend Rank As Decimal

        Friend Priority As RobotLocalConfiguration.EnumRobotPriority

        Friend Priority_Index As Integer = 1

        ''' <summary>
        ''' Copies identity and priority values out of the robot at construction, so later changes
        ''' to the robot don't reach the proxy. r.Parent must be set, or reading its ItemGUID
        ''' throws.
        ''' </summary>
        Public Sub New(r As Robot)

            ItemGUID = r.ItemGUID
            Priority = r.SettingsLocal.Priority
            Priority_Index = r.SettingsLocal.Priority_Index
            ParentItemGUID = r.Parent.ItemGUID
            Rank = r.Rank

        End Sub

    End Class

    <System.Serializable()> _
    <Bindable(True)> _
    Public NotInheritable Class RobotGroup
        Inherits RobotBase

        ''' <summary>
        ''' Guard flags against re-entry: while an after-trade action is running on sibling robots,
        ''' a nested call of the same kind returns at once.
        ''' </summary>
        Private IsProcessAfterEntryTradeAction As Boolean

        Private IsProcessAfterExitTradeAction As Boolean

        Public Sub New()

            OverridesGlobalConfiguration = True

        End Sub

        Public Sub New(t As String)

            Title = t
            OverridesGlobalConfiguration = True

        End Sub

        ''' <summary>
        ''' OverridesGlobalConfiguration is assigned after Load, so a loaded group always ends up
        ''' using its own global settings, whatever loading left there.
        ''' </summary>
        Public Sub New(e As XElement)

            Load(e)
            OverridesGlobalConfiguration = True


        End Sub

        Public Overrides Property Title As String
            Get
                ' Comparing a String with Nothing in VB is also true for an empty string. So only
                ' a non-empty symbol adds the prefix: symbol "abc" with base title "Scalper" gives
                ' "ABC - Scalper".
                If SettingsGroup.Symbol = Nothing = False Then
                    Return SettingsGroup.Symbol.ToUpper + " - " + MyBase.Title
                Else
                    Return MyBase.Title
                End If

            End Get
            Set(value As String)
                ' Only the base title is stored. The symbol prefix is added on every read, so
                ' assigning a read-back title would add the prefix twice.
                MyBase.Title = value
            End Set
        End Property

        Friend Overrides Sub UnDock()

            ' Loops over a ToList snapshot, so robots that change Items while handling the call
            ' don't break the enumeration. The other loops in this class walk Items directly.
            Items.ToList.ForEach(Sub(r)

                                     r.UnDock()

                                 End Sub)

        End Sub

        Friend Overrides Sub Reset()

            Items.ToList.ForEach(Sub(r)

                                     r.Reset()

                                 End Sub)

        End Sub

        Friend Overrides Sub Dock()

            Items.ToList.ForEach(Sub(r)

                                     r.Dock()

                                 End Sub)

        End Sub

        Public Overrides Sub ReIssueGUID()

            ' The group gets its new identifier before its children do. Children's ParentItemGUID
            ' values copied earlier, for example into a RobotProxy, will then be stale.
            MyBase.ReIssueGUID()

            For Each r In Items
                r.ReIssueGUID()
            Next

        End Sub


        Public Overrides ReadOnly Property NumberOfDayTrades As Integer
            Get
                ' Each statistic is the sum over the child robots. The setters below discard any
                ' value given, so these totals can only change through the children.
                Return Items.Sum(Function(r) r.NumberOfDayTrades)

            End Get
        End Property

        Public Overrides Property Gain As Decimal
            Get
                Return Items.Sum(Function(r) r.Gain)

            End Get
            Set(value As Decimal)

            End Set
        End Property

        Public Overrides Property EnteringTrades As Integer
            Get
                Return Items.Sum(Function(r) r.EnteringTrades)

            End Get
            Set(value As Integer)

            End Set
        End Property

        Public Overrides Property ExitingTrades As Integer
            Get
                Return Items.Sum(Function(r) r.ExitingTrades)

            End Get
            Set(value As Integer)

            End Set
        End Property


        Public Overrides Property FailedTrades As Integer
            Get
                Return Items.Sum(Function(r) r.FailedTrades)

            End Get
            Set(value As Integer)

            End Set
        End Property


        Public Overrides Property SuccessfulTrades As Integer
            Get
                Return Items.Sum(Function(r) r.SuccessfulTrades)

            End Get
            Set(value As Integer)
            End Set
        End Property


        Friend Overrides Sub ClosePosition()

            For Each r In Items
                r.ClosePosition()
            Next

        End Sub

        Friend Overrides Sub ClosePositionManually()

            For Each r In Items
                r.ClosePositionManually()
            Next

        End Sub

        Friend Overrides Sub MarkAsClean()
            MyBase.MarkAsClean()

            For Each r In Items
                r.MarkAsClean()
            Next

        End Sub

        ''' <summary>
        ''' Child robots are owned by this group. Add sets each robot's Parent to the group, so
        ''' adding robots straight to Items skips that link.
        ''' </summary>
        Private _Items As New GSObservableCollection(Of Robot)

        <Display(AutoGenerateField:=False)>
        Public Property Items As GSObservableCollection(Of Robot)
            Get
                Return _Items

            End Get
            Set(value As GSObservableCollection(Of Robot))
                _Items = value

            End Set
        End Property


        Public Overrides ReadOnly Property SettingsGlobal As RobotGlobalConfiguration
            Get
                ' An overriding group uses its own settings. Otherwise it reads the root's
                ' settings, and any failure there, such as a group with no root, yields Nothing.
                If OverridesGlobalConfiguration = True Then

                    Return MyBase.SettingsGlobal

                Else

                    Try

                        Return Root.SettingsGlobal

                    Catch

                        Return Nothing

                    End Try

                End If

            End Get
        End Property


        Friend Overrides ReadOnly Property Root As RobotGroupRoot
            Get
                ' Parent is returned as the root with no explicit cast, so a group is expected to
                ' sit directly under a RobotGroupRoot. Remove casts the same way.
                Return Parent
            End Get
        End Property


        Friend Overrides Sub Trigger()



        End Sub


        Friend Overrides Sub [Resume]()

            For Each r In Items
                r.Resume()
            Next

        End Sub

        Friend Overrides Sub Pause()

            For Each r In Items
                r.Pause()
            Next

        End Sub

        Friend Overrides Sub TakeOfflineByUI()

            For Each r In Items
                r.TakeOfflineByUI()
            Next

        End Sub

        Friend Overrides Sub PlaceOnlineByUI()

            For Each r In Items
                r.PlaceOnlineByUI()
            Next

        End Sub

        Friend Overrides Sub ResetByUI()

            For Each r In Items
                r.ResetByUI()
            Next

        End Sub

        ''' <summary>
        ''' Pushes the group's symbol into each robot's order just before that robot goes online, so
        ''' robots in a group trade the group's symbol when one is set.
        ''' </summary>
        Friend Overrides Sub PlaceOnline()

            For Each r In Items

                ApplyRulesFromGroup(r)
                r.PlaceOnline()

            Next

        End Sub

        Friend Overrides Sub ResetPerformanceMetrics()

            For Each r In Items
                r.ResetPerformanceMetrics()
            Next

        End Sub

        Friend Overrides Sub TakeOffline()

            For Each r In Items
                r.TakeOffline()
            Next


        End Sub


        Friend Overrides Sub Remove()
            CType(Parent, RobotGroupRoot).Items.Remove(Me)

        End Sub

        Friend Overrides Sub Add()

            ' A group without a root gets a robot with bare defaults. Otherwise the root's default
            ' robot configuration is saved and reloaded into the new robot's local settings, which
            ' copies the values instead of sharing an object.
            If Root Is Nothing = True Then

                Add(New Robot("New Robot"))
                Return

            End If

            Dim r As New Robot("New Robot")
            r.SettingsLocal.Load(Root.DefaultRobotConfiguration.Save)

            Add(r)

        End Sub

        Friend Overrides Sub Add(e As RobotBase)

            ' Parent is set before insertion, so the robot already points at this group when it
            ' appears in Items. Passing a RobotBase that isn't a Robot throws on the cast, after
            ' Parent has already been changed.
            e.Parent = Me
            Items.Add(CType(e, Robot))

        End Sub

        Public Overrides Function Save() As XElement
            Dim e As XElement = MyBase.Save
            ' Each robot is saved as its own child element inside "Robots", which Load reads back
            ' one element at a time.
            Dim RobotsXML As XElement = CreateNewByName("Robots")

            For Each r In Items
                RobotsXML.Add(r.Save())
            Next

            e.Add(RobotsXML)

            Return e

        End Function

        Public Overrides Sub Load(e As XElement)
            MyBase.Load(e)

            ' Errors are swallowed: a bad robot element is skipped and the robots after it still
            ' load. Load appends, so loading twice duplicates robots.
            Try

                If e.Element("Robots") Is Nothing = False Then

                    For Each re In e.Element("Robots").Elements
                        Try
                            Add(New Robot(re))
                        Catch ex As Exception
                        End Try
                    Next

                End If

            Catch ex As Exception

            End Try

        End Sub

        Public Function IsOverMaxRobotsAllowedTrading() As Boolean
            ' If override is enabled then run the checks from here
            If OverridesGlobalConfiguration = True Then

                ' An unset limit means no cap. Otherwise the group is at its cap once the count
                ' reaches the limit: with a limit of 3 and a count of 3, this returns True.
                If SettingsGroup.MaxRobotsAllowedTradingAtOnce = Nothing = True Then
                    Return False

                End If


                Return SettingsGroup.MaxRobotsAllowedTradingAtOnce <= GetCountAtStatusBetter(EnumRobotStatus.Trade_Pending)

            End If

            ' If not then check against the root robot container class
            Return Root.IsOverMaxRobotsAllowedTrading()


        End Function


        ''' <summary>
        ''' Robots are compared by ItemGUID, so the robot that traded is left alone. Bringing others
        ''' online calls each robot's own PlaceOnline directly, without ApplyRulesFromGroup; taking
        ''' others offline also skips docked robots.
        ''' </summary>
        Private Sub ProcessAfterEntryTradeAction(ByVal r As Robot, ByVal B As RobotGroupConfiguration.EnumAfterTradeAction)
            Select Case B

                Case RobotGroupConfiguration.EnumAfterTradeAction.Continue_Running

                ' No action needed since the robot keep running


                Case RobotGroupConfiguration.EnumAfterTradeAction.Bring_Other_Robots_Online

                    For Each m In Items

                        If m.ItemGUID <> r.ItemGUID Then _
                            m.PlaceOnline()

                    Next

                Case RobotGroupConfiguration.EnumAfterTradeAction.Take_Other_Robots_Offline

                    For Each m In Items

                        If m.ItemGUID <> r.ItemGUID = True AndAlso m.IsDocked() = False Then _
                            m.TakeOffline()

                    Next

            End Select

        End Sub

        ''' <summary>
        ''' Sets the flag around the action, so PlaceOnline or TakeOffline on siblings that leads
        ''' back here does nothing until the outer call ends.
        ''' </summary>
        Public Sub ProcessAfterEntryTradeAction(r As Robot)

            If IsProcessAfterEntryTradeAction = True Then
                Return

            End If

            IsProcessAfterEntryTradeAction = True

            ProcessAfterEntryTradeAction(r, SettingsGroup.AfterRobotCompletesEntryTrade)

            IsProcessAfterEntryTradeAction = False

        End Sub

        Public Sub ProcessAfterExitTradeAction(r As Robot)

            If IsProcessAfterExitTradeAction = True Then
                Return
            End If

            IsProcessAfterExitTradeAction = True

            ' Exit trades use the same action handler as entry trades, but driven by the
            ' AfterRobotCompletesExitTrade setting.
            ProcessAfterEntryTradeAction(r, SettingsGroup.AfterRobotCompletesExitTrade)

            IsProcessAfterExitTradeAction = False

        End Sub

        Public Sub ProcessAfterCancelTradeAction(r As Robot)

            ' Shares the exit flag and the exit setting, so a cancel that arrives during an exit
            ' action is ignored, and the reverse is true as well.
            If IsProcessAfterExitTradeAction = True Then
                Return
            End If

            IsProcessAfterExitTradeAction = True

            ProcessAfterEntryTradeAction(r, SettingsGroup.AfterRobotCompletesExitTrade)

            IsProcessAfterExitTradeAction = False

        End Sub

        Public Sub ApplyRulesFromGroup(r As Robot)

            ' Only a non-empty group symbol is applied. SyncOrderSymbol then runs on the order
            ' after its symbol field has been overwritten.
            If SettingsGroup.Symbol = Nothing <> True Then

                With r.Order

                    .symbol = SettingsGroup.Symbol

                    .SyncOrderSymbol()

                End With


            End If

        End Sub

    End Class

End Namespace
