' RobotGroupRoot is the top of a two-level tree: it holds RobotGroup items, and each group holds
' Robot items. Lifecycle commands, such as going online or offline, reset, dock, pause and closing
' positions, are passed down to every group, and the trade and gain figures are sums over the
' groups. Save writes the base data, a "RobotsGroups" element with each group's own save, and a
' comma-joined list of robot GUIDs that still await order-list binding; Load rebuilds all of
' these. Host code answers the validation events through ByRef Boolean arguments that its handlers
' set.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Data.DataContainers

Namespace Abstracts
    <Serializable()>
    <System.ComponentModel.Bindable(True)>
    Public NotInheritable Class RobotGroupRoot
        Inherits garleDor.Abstracts.RobotBase
        Implements garleDor.Interfaces.ILayout
        Sub New()

        End Sub
        Sub New(ByVal t As String)
            Title = t
        End Sub
        ''' <summary>
        ''' Rebuilds the whole tree from XML through Load, including the groups and the pending
        ''' binding list.
        ''' </summary>
        Sub New(ByVal e As XElement)
            Load(e)
        End Sub
        Friend Event OnRobotPlacedOffline(r As Robot)
        ''' <summary>
        ''' The handler must set c to True to allow the robot online; CanPlaceOnline starts c as
        ''' False, so with no subscriber the answer is False.
        ''' </summary>
        Public Event OnValidateCanPlaceOnline(ByRef c As Boolean, r As Robot)
        Public Event OnValidateIsReattachmentSuggested(ByRef c As Boolean, r As Robot)
        Public Event OnReAttachRequest(r As Robot)
        Public Property DefaultRobotConfiguration As New RobotLocalConfiguration
        Friend SelectedItem As String


        Public Event OnClosePosition(r As Robot)
        ''' <summary>
        ''' Holds robot GUIDs, not robot objects. AddToRequireOrderlistBindingIfNeed adds to it
        ''' without duplicates, and Save and Load keep it as one comma-separated attribute.
        ''' </summary>
        Friend ListOfRobotsThatRequireAlignmentwithLiveOrderList As New List(Of String)
        ''' <summary>
        ''' The root keeps no status of its own for UI commands; each one is simply repeated on
        ''' every group.
        ''' </summary>
        Friend Overrides Sub TakeOfflineByUI()
            For Each g In Items
                g.TakeOfflineByUI()
            Next
        End Sub

        Friend Overrides Sub PlaceOnlineByUI()
            For Each g In Items
                g.PlaceOnlineByUI()
            Next
        End Sub
        Friend Overrides Sub ResetByUI()
            For Each g In Items
                g.ResetByUI()
            Next
        End Sub
        Friend Overrides Sub UnDock()
            ' ForEach runs over a ToList copy, so a group that changes Items while undocking does
            ' not break the enumeration.
            Items.ToList.ForEach(Sub(r As RobotGroup)
                                     r.UnDock()
                                 End Sub)
        End Sub
        Friend Overrides Sub Reset()
            For Each g In Items
                g.Reset()
            Next
        End Sub
        Overrides ReadOnly Property NumberOfDayTrades As Integer
            Get
                ' The total is always derived from the groups; for example, groups with 2 and 3
                ' day trades give 5.
                Return Items.Sum(Function(r As RobotGroup)
                                     Return r.NumberOfDayTrades
                                 End Function)
            End Get
        End Property
        ''' <summary>
        ''' The assigned value is discarded because the getter recomputes from the groups; the
        ''' setter only calls NotifyGainChange.
        ''' </summary>
        Overrides Property EnteringTrades As Integer
            Get
                Return Items.Sum(Function(r As RobotGroup)
                                     Return r.EnteringTrades
                                 End Function)
            End Get
            Set(value As Integer)
                Me.NotifyGainChange()
            End Set
        End Property
        Overrides Property ExitingTrades As Integer
            Get
                Return Items.Sum(Function(r As RobotGroup)
                                     Return r.ExitingTrades
                                 End Function)
            End Get
            Set(value As Integer)
                NotifyGainChange()
            End Set
        End Property
        Overrides Property Gain As Decimal
            Get
                Return Items.Sum(Function(r As RobotGroup)
                                     Return r.Gain
                                 End Function)
            End Get
            Set(value As Decimal)
                NotifyGainChange()
            End Set
        End Property
        Friend Overrides Sub ClosePosition()
            For Each g In Items
                g.ClosePosition()
            Next
        End Sub
        Friend Overrides Sub ClosePositionManually()
            For Each g In Items
                g.ClosePositionManually()
            Next
        End Sub

        Friend Overrides Sub Dock()
            Items.ToList.ForEach(Sub(r As RobotGroup)
                                     r.Dock()
                                 End Sub)


        End Sub
        ''' <summary>
        ''' As with the gain properties, the setter ignores its value and only calls
        ''' NotifyTradesChange, since the count comes from the groups.
        ''' </summary>
        Overrides Property FailedTrades As Integer
            Get
                Return Items.Sum(Function(r As RobotGroup)
                                     Return r.FailedTrades
                                 End Function)
            End Get
            Set(value As Integer)
                NotifyTradesChange()
            End Set
        End Property
        Overrides Property SuccessfulTrades As Integer
            Get
                Return Items.Sum(Function(r As RobotGroup)
                                     Return r.SuccessfulTrades
                                 End Function)
            End Get
            Set(value As Integer)
                NotifyTradesChange()
            End Set
        End Property
        ''' <summary>
        ''' Exceptions thrown by event handlers are swallowed, so a failing subscriber cannot break
        ''' the caller that reported the robot.
        ''' </summary>
        Friend Sub NotifyPlacedOffLine(r As Robot)
            Try
                RaiseEvent OnRobotPlacedOffline(r)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Searches linearly, group by group and then robot by robot, and returns the first robot
        ''' whose GUID matches, or Nothing when none does.
        ''' </summary>
        Function FindByGUID(e As String) As Robot
            For Each g In Items
                For Each r In g.Items
                    If r.ItemGUID = e Then Return r
                Next
            Next
            Return Nothing
        End Function
        ''' <summary>
        ''' Matches the group by the GUID of the robot's parent, then the robot by its own GUID.
        ''' When no group matches, reading Items on Nothing throws a NullReferenceException, which
        ''' UpdateDataFrom catches.
        ''' </summary>
        Function Find(e As Robot) As Robot
            Dim groupGUID As String = e.Parent.ItemGUID
            Dim robotGUID As String = e.ItemGUID
            Return Items.Where(Function(g) g IsNot Nothing AndAlso g.ItemGUID = groupGUID).FirstOrDefault.Items.Where(Function(r) r IsNot Nothing AndAlso r.ItemGUID = robotGUID).FirstOrDefault
        End Function
        ''' <summary>
        ''' Null entries are skipped, and Nothing is returned when no group has the GUID.
        ''' </summary>
        Function Find(e As RobotGroup) As RobotGroup
            Dim groupGUID As String = e.ItemGUID
            Return Items.FirstOrDefault(Function(r) r IsNot Nothing AndAlso r.ItemGUID = groupGUID)
        End Function
        ''' <summary>
        ''' The root's own state is marked first, then each group's.
        ''' </summary>
        Friend Overrides Sub MarkAsClean()
            MyBase.MarkAsClean()
            For Each g In Items
                g.MarkAsClean()
            Next
        End Sub
        Friend Overrides Sub Trigger()

        End Sub
        Friend Overrides Sub PlaceOnline()
            For Each r In Items
                r.PlaceOnline()
            Next
        End Sub
        Friend Overrides Sub [Resume]()
            For Each r In Items
                r.[Resume]()
            Next
        End Sub
        Friend Overrides Sub TakeOffline()
            For Each r In Items
                r.TakeOffline()
            Next
        End Sub
        Friend Overrides Sub ResetPerformanceMetrics()
            For Each r In Items
                r.ResetPerformanceMetrics()
            Next
        End Sub
        Friend Overrides Sub Pause()
            For Each r In Items
                r.Pause()
            Next
        End Sub
        ''' <summary>
        ''' The root is its own Root, so no search is needed to reach the top from here.
        ''' </summary>
        Friend Overrides ReadOnly Property Root As RobotGroupRoot
            Get
                Return Me
            End Get
        End Property
        ''' <summary>
        ''' Goes through Add(RobotBase), so the new group's Parent is set to this root.
        ''' </summary>
        Friend Overrides Sub Add()
            Add(New RobotGroup("New Robot Group"))
        End Sub
        <Display(AutoGenerateField:=False)>
        Public Property Items As New GSObservableCollection(Of RobotGroup)
        ''' <summary>
        ''' Builds a sample tree of three groups; the first gets three calls to its Add. The order
        ''' matters, because Items(0) exists only after the first Add.
        ''' </summary>
        Friend Sub Populate()
            Add()
            With Items(0)
                .Add()
                .Add()
                .Add()
            End With
            Add()
            Add()
        End Sub
        ''' <summary>
        ''' The GUIDs are joined with commas; for example, "a" and "b" become "a,b". The attribute
        ''' is written only when the list is not empty.
        ''' </summary>
        Public Overrides Function Save() As XElement
            Dim r = MyBase.Save
            Dim groups = CreateNewByName("RobotsGroups")
            For Each o In Items
                groups.Add(o.Save)
            Next
            If ListOfRobotsThatRequireAlignmentwithLiveOrderList.Count > 0 Then
                Dim orderlistids As String = Nothing
                For Each o In ListOfRobotsThatRequireAlignmentwithLiveOrderList
                    If orderlistids = Nothing Then
                        orderlistids = o
                    Else
                        orderlistids += "," & o
                    End If
                Next

                SaveAttributeShared(r, "OrderListBinder", orderlistids)
            End If
            r.Add(groups)
            Return r
        End Function
        ''' <summary>
        ''' Parent is set before the item enters Items, so handlers of the collection see a group
        ''' that is already linked to this root.
        ''' </summary>
        Friend Overrides Sub Add(e As RobotBase)
            e.Parent = Me
            Items.Add(e)
        End Sub
        ''' <summary>
        ''' The two Try blocks are independent, so a broken "RobotsGroups" section still lets the
        ''' binding list load. A failure partway through leaves the groups that were already added.
        ''' </summary>
        Public Overrides Sub Load(e As XElement)
            MyBase.Load(e)
            Try
                Items.Clear()
                If Not e.Element("RobotsGroups") Is Nothing Then
                    For Each o In e.Element("RobotsGroups").Elements
                        Add(New RobotGroup(o))
                    Next
                End If
            Catch
            End Try
            Try
                ListOfRobotsThatRequireAlignmentwithLiveOrderList.Clear()
                Dim orderlistids As String = LoadAttributeShared(e, "OrderListBinder", Nothing)
                ' In VB, comparing a String to Nothing with <> is also False for an empty string,
                ' so an empty attribute adds no entries. Split turns "a,b" into "a" and "b".
                If orderlistids <> Nothing Then
                    Dim orders As String() = orderlistids.Split(",")
                    For Each rid In orders
                        ListOfRobotsThatRequireAlignmentwithLiveOrderList.Add(rid)
                    Next
                End If
            Catch
            End Try
        End Sub
        ''' <summary>
        ''' First runs this root's own Load on rg's shallow save. Then each group and robot
        ''' currently in Items is matched in rg by GUID and reloaded from its shallow save. A node
        ''' with no match makes Find fail or return Nothing, and the Try blocks skip it so the
        ''' remaining nodes still update.
        ''' </summary>
        Friend Sub UpdateDataFrom(rg As RobotGroupRoot)
            Load(rg.SaveShallow)
            For Each g In Items
                Try
                    g.Load(rg.Find(g).SaveShallow)
                Catch
                End Try
                For Each r In g.Items
                    Try
                        r.Load(rg.Find(r).SaveShallow)
                    Catch ex As Exception
                    End Try
                Next

            Next
        End Sub
        Friend Sub NotifiyClosePosition(r As Robot)
            RaiseEvent OnClosePosition(r)
        End Sub

        Friend Function HasOrderlistBindingsPending() As Boolean
            Return ListOfRobotsThatRequireAlignmentwithLiveOrderList.Any
        End Function
        ''' <summary>
        ''' Only robots that report RequiresAttachRobotsToRealOrderListToCompleteCycle are recorded,
        ''' and each GUID is recorded once.
        ''' </summary>
        Friend Sub AddToRequireOrderlistBindingIfNeed(r As Robot)
            If r.RequiresAttachRobotsToRealOrderListToCompleteCycle Then
                If Not ListOfRobotsThatRequireAlignmentwithLiveOrderList.Contains(r.ItemGUID) Then
                    ListOfRobotsThatRequireAlignmentwithLiveOrderList.Add(r.ItemGUID)
                End If
            End If
        End Sub
        ''' <summary>
        ''' An Integer compared with Nothing tests for 0, so a limit of 0 means no limit. With a
        ''' limit of 5 and a count of 5 the result is True, since reaching the limit counts as being
        ''' over it.
        ''' </summary>
        Function IsOverMaxRobotsAllowedTrading() As Boolean
            If SettingsGlobal.MaxRobotsAllowedTradingAtOnce = Nothing Then
                Return False
            Else
                Return SettingsGlobal.MaxRobotsAllowedTradingAtOnce <= GetCountAtStatusBetter(RobotBase.EnumRobotStatus.Trade_Pending)
            End If
        End Function
        Function CanPlaceOnline(r As Robot) As Boolean
            Dim c As Boolean
            RaiseEvent OnValidateCanPlaceOnline(c, r)
            Return c
        End Function

        Function IsReattachmentSuggested(r As Robot) As Boolean
            Dim c As Boolean
            RaiseEvent OnValidateIsReattachmentSuggested(c, r)
            Return c
        End Function

        ''' <summary>
        ''' Only raises the request; any reattaching is done by the event's handlers.
        ''' </summary>
        Sub ReAttach(r As Robot)
            RaiseEvent OnReAttachRequest(r)
        End Sub
        Friend RobotsTrading As New GSObservableCollection
        ''' <summary>
        ''' RobotsTrading tracks robots in Trading status: a robot is added the first time it
        ''' reports Trading and removed on any other status, and the Contains checks prevent
        ''' duplicates.
        ''' </summary>
        Friend Sub NotifyStatus(r As Robot)
            If r.RobotStatus = RobotBase.EnumRobotStatus.Trading Then
                If Not RobotsTrading.Contains(r) Then RobotsTrading.Add(r)
            Else
                If RobotsTrading.Contains(r) Then RobotsTrading.Remove(r)
            End If
        End Sub
        ''' <summary>
        ''' SaveLayout appends Save's element to e, and LoadLayout reads it back from e's first
        ''' node, so the root element must be the first node inside the layout container.
        ''' </summary>
        Public Sub LoadLayout(e As XElement) Implements garleDor.Interfaces.ILayout.LoadLayout
            Load(e.FirstNode)
        End Sub
        Public Sub SaveLayout(e As XElement) Implements garleDor.Interfaces.ILayout.SaveLayout
            e.Add(Save)
        End Sub
    End Class


End Namespace
