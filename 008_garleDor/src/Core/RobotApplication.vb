Imports System.Collections.ObjectModel
Imports garleDor.Abstracts
Imports garleDor.Data.DataContainers
Imports garleDor.Response
Imports garleDor.Settings

Namespace Core
    ''' <summary>
    ''' Coordinates the robot tree of one root, its groups and their robots. Each background pass
    ''' validates and marks robots and places robot orders. It also books win and loss from order
    ''' responses and reconciles cancelled and orphaned orders against each account's order queue.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class RobotApplication
        Inherits GenericItemsApplication
        Implements Interfaces.IAddInRobotApplicationInterface

        Friend WithEvents RobotRoot As RobotGroupRoot
        Friend Event OnRobotConfigurationViewChange()
        Public Event OnPerformanceMetricChange()
        Friend RobotSwitches As New RobotSwitchSet

        Public Sub New(ByVal m As MasterApplication, ByVal d As IOApplication.EnumDataStore)
            MyBase.New(m, d)
        End Sub

        ''' <summary>
        ''' Records a copy of a robot order for the next reconcile pass without changing the order's
        ''' status, unlike CancelRobotOrder. Non-robot orders are ignored.
        ''' </summary>
        Friend Sub CancelRobotOrderByForce(ByVal o As Order)
            If o.IsRobotOrder Then RobotSwitches.RobotOrdersCancelled.Add(o.Copy)
        End Sub

        ''' <summary>
        ''' Take into account the robot settings and puts it offline or online. 
        ''' </summary>
        ''' <param name="r"></param>
        ''' <remarks></remarks>
        Friend Sub SetRobotStateBasedOnCancel(ByVal r As Robot)

            If r Is Nothing Then Exit Sub

            Dim Grp As RobotGroup = r.Parent
            ' A group that overrides local configuration supplies the cancel action for all its
            ' robots, and the robot's own setting is then ignored.
            Dim ActionCancel As RobotLocalConfiguration.EnumPostTradeAction = If(Grp.OverridesLocalConfiguration, Grp.SettingsLocal.Cancelled_Trade_Action, r.SettingsLocal.Cancelled_Trade_Action)
            ' When robot trading is disabled globally, the robot is always taken offline, whatever
            ' cancel action is configured.
            Dim OverrideAllTradingOnline As Boolean = Not Master.Applications.Config.Robot.RobotTradingIsEnabled

            If ActionCancel = RobotLocalConfiguration.EnumPostTradeAction.Take_Offline OrElse
               OverrideAllTradingOnline Then
                r.TakeOffline()
            Else
                r.TimeStamp()
                r.PlaceOnlineByForceOrTakeOffline()
            End If

        End Sub

        ''' <summary>
        ''' This runs in two phases. First, cancelled robot orders are handled once per robot GUID
        ''' and then dropped from the cancelled set. Second, every trading robot is checked for
        ''' orphaning against its account's order queue.
        ''' </summary>
        Friend Sub ReconcileRobotsCurrentlyTrading()

            'Search through the pool and make sure that all robots have their trades reconciled.
            If RobotSwitches.RobotOrdersCancelled.Any Then

                ' Every GUID is recorded, including those whose robot is no longer found, so their
                ' cancelled entries are still purged afterwards.
                Dim RobotsNotProcessedByThisProgram As New List(Of String)
                Dim r As Robot

                RobotSwitches.RobotOrdersCancelled.GroupBy(Function(n As Order) n.RobotGUID).ToList.ForEach(
                    Sub(o)
                        If Not RobotsNotProcessedByThisProgram.Contains(o.Key) Then
                            RobotsNotProcessedByThisProgram.Add(o.Key)

                            r = Me.FindRobot(o.Key)
                            If Not r Is Nothing Then
                                ' A robot whose orders can still execute keeps its current state.
                                ' Only the online handling below may still apply to it.
                                If Not Me.HasOrdersInQueueThatCanBeExecuted(r) Then Me.SetRobotStateBasedOnCancel(r)
                                ' This reads the robot's own setting, not the group override. It
                                ' runs whether or not the robot's state was changed on the line
                                ' above.
                                If r.SettingsLocal.Cancelled_Trade_Action = garleDor.Abstracts.RobotLocalConfiguration.EnumPostTradeAction.Place_Online Then

                                    'We do not place online since this happens at the group level.
                                    If r.LocalParentSettingDoOverride Then
                                        CType(r.Parent, RobotGroup).ProcessAfterCancelTradeAction(r)
                                    Else
                                        r.PlaceOnline()
                                    End If

                                End If

                            End If

                        End If
                    End Sub)

                'removes orders from the list per robot guid grouping
                For Each guid In RobotsNotProcessedByThisProgram
                    ' Matches are collected with ToList before removal, so the list being removed
                    ' from is not the one being enumerated.
                    RobotSwitches.RobotOrdersCancelled.Where(Function(o As Order) o.RobotGUID = guid).ToList.ForEach(Sub(o) Me.RobotSwitches.RobotOrdersCancelled.Remove(o))
                Next

            End If

            If Me.RobotRoot.RobotsTrading.Any Then

                ' Each LoopingStart is matched by a LoopingEnd after its loop. Keep them paired
                ' when adding exits.
                Me.RobotRoot.RobotsTrading.LoopingStart()
                For Each DataPool In Me.Master.DataManager(DataPoolManager.EnumServicesSubTypes.Order_Que)

                    DataPool.Value.Items.LoopingStart()

                    For Each r As Robot In Me.RobotRoot.RobotsTrading

                        ' A robot is only checked against the queue of its own account.
                        If r.OrderAccountID = DataPool.Key Then
                            Try
                                ' A trading robot with no order of its GUID in its account's queue
                                ' is an orphan. It is stamped, its post-trade orphan handling
                                ' runs, and its orphan count grows. A failure for one robot is
                                ' swallowed so the others are still checked.
                                If Not DataPool.Value.Items.Any(Function(o As Order) o.RobotGUID = r.ItemGUID) Then
                                    With r
                                        .TimeStamp()
                                        .ProcessPostTradeOrphan()
                                        .IncrementOrphanedTrades()
                                    End With
                                End If
                            Catch
                            End Try
                        End If

                    Next

                    DataPool.Value.Items.LoopingEnd()

                Next
                Me.RobotRoot.RobotsTrading.LoopingEnd()

            End If

        End Sub

        Private WithEvents ConfigRobot As RobotConfigSetting

        Public Overrides Sub Start()
            MyBase.Start()

            ' The root is created only on first start. Afterwards Items(0) is always taken to be
            ' the root.
            If Me.Items.Count = 0 Then
                'Creates the root object
                Me.Items.Add(New RobotGroupRoot("Robot Root"))
                CType(Me.Items(0), RobotGroupRoot).Populate()
            End If

            Me.RobotRoot = Me.Items(0)
            ' Assigning this WithEvents field hooks the robot enabled-state handler below.
            Me.ConfigRobot = GetMaster.Applications.Config.Robot

        End Sub

        Friend Sub NotifyRobotConfigurationViewChange()
            RaiseEvent OnRobotConfigurationViewChange()
        End Sub

        ''' <summary>
        ''' Searches only two levels: groups directly under the root, and robots directly under each
        ''' group. Returns Nothing when the robot is not found or when the search throws.
        ''' </summary>
        Friend Function FindRobot(ByVal Key As String) As Robot

            Try

                For Each rg As RobotGroup In Me.RobotRoot.Items
                    For Each r As Robot In rg.Items
                        If r.ItemGUID = Key Then
                            Return r
                        End If
                    Next
                Next

            Catch
                Return Nothing
            End Try

            Return Nothing

        End Function

        Friend Function FindRobot(ByVal r As RobotProxy) As Robot
            Try
                ' First throws when no group matches the proxy's parent GUID, and the catch turns
                ' that into Nothing.
                Return Me.RobotRoot.Items.Where(Function(rg) Not rg Is Nothing AndAlso StringEquals(rg.ItemGUID, r.ParentItemGUID)).First.Items.FirstOrDefault(Function(x) Not x Is Nothing AndAlso StringEquals(x.ItemGUID, r.ItemGUID))
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' ToList returns a snapshot, so later additions to or removals from the queue do not show
        ''' in it. Only orders of robot origin with this robot's GUID are included.
        ''' </summary>
        Friend Function GetOrdersAssociatedRobotsAsCopiedList(ByVal r As Robot) As IEnumerable(Of BaseAbstract)
            Return Me.Master.DataManager.PoolOfOrderQue(r.OrderAccountID).Items.Where(Function(o As Order) Not o Is Nothing AndAlso (o.OrderOrigin = Order.EnumOrderOrigin.Robot AndAlso StringEquals(o.RobotGUID, r.ItemGUID))).ToList
        End Function

        Friend Function GetOrdersAssociatedRobotsCount(ByVal AccountID As String) As Integer
            Return Me.Master.DataManager.PoolOfOrderQue(AccountID).Items.Where(Function(o As Order) Not o Is Nothing AndAlso (o.OrderOrigin = Order.EnumOrderOrigin.Robot)).Count
        End Function

        Friend Sub RemoveExpiredOrCancelledRobotOrdersPassively()
            ' The pool list is copied first, so pools added during the pass are not visited.
            Me.Master.DataManager(DataPoolManager.EnumServicesSubTypes.Order_Que).ToList.ForEach(Sub(kd) Me.RemoveExpiredOrCancelledRobotOrdersPassively(kd.Key))
        End Sub

        ''' <summary>
        ''' Resets each robot that has an expired or cancelled robot order waiting for removal, once
        ''' per robot even if it has several such orders. The orders themselves are not removed
        ''' here.
        ''' </summary>
        Friend Sub RemoveExpiredOrCancelledRobotOrdersPassively(ByVal AccountID As String)

            Dim CancelledRobotOrders As New List(Of String)

            'Gather the robot guids to be checked
            Me.Master.DataManager.PoolOfOrderQue(AccountID).Items.Where(Function(o As Order) Not o Is Nothing AndAlso (o.IsExpiredRobotOrderToBeRemoved() OrElse o.IsCancelledRobotOrderToBeRemoved())).ToList.ForEach(Sub(o As Order) If Not CancelledRobotOrders.Contains(o.RobotGUID) Then CancelledRobotOrders.Add(o.RobotGUID))

            For Each RobotGroupID In CancelledRobotOrders
                ' Unknown GUIDs and reset failures are ignored.
                Me.ResetRobotSilently(RobotGroupID)
            Next

        End Sub

        Friend Function MaxRobotsAllowedOnlineAtOnceIsValid() As Boolean

            ' Zero means no limit.
            If RobotRoot.SettingsGlobal.MaxRobotsAllowedRunningAtOnce = 0 Then Return True
            Dim CurrentOnlineCount As Integer = RobotRoot.GetRobotsCount(RobotBase.EnumRobotStatus.Online)

            ' The comparison is strictly less than. With a maximum of 5, four online robots pass
            ' and five do not.
            Return CurrentOnlineCount < RobotRoot.SettingsGlobal.MaxRobotsAllowedRunningAtOnce

        End Function

        ''' <summary>
        ''' Gets all the robots marked as trade candidates, sorts and then iterates through them, placing trades
        ''' Once the poll of candidates has been satisified the loop is exited.
        ''' </summary>
        ''' <param name="r"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function PlaceTradesForAllTradeCandiates(ByVal r As RobotGroupRoot) As RobotProcessingResponse
            ' Returns an empty response when the online limit is already reached or no robot is a
            ' candidate.
            Dim response As New RobotProcessingResponse
            If MaxRobotsAllowedOnlineAtOnceIsValid() Then

                Dim PollOfTradeCandidates As New List(Of RobotProxy)
                'First collect the robots ready for candidate list
                For Each RootChild As RobotGroup In r.Items
                    ' Groups already over their own trading limit contribute no candidates.
                    If Not RootChild.IsOverMaxRobotsAllowedTrading Then
                        For Each rb As Robot In RootChild.Items
                            ' Proxies are resolved again below by group and robot GUID, so a robot
                            ' removed between collection and placement is skipped instead of
                            ' traded.
                            If rb.IsTradingCandidate Then PollOfTradeCandidates.Add(New garleDor.Abstracts.RobotProxy(rb))
                        Next
                    End If
                Next

                If PollOfTradeCandidates.Count = 0 Then Return response

                Dim rbp As Robot
                ' Rank is ascending, so Rank 1 is placed before Rank 2. Ties keep collection order
                ' (group order, then robot order), since LINQ Order By is stable.
                Dim PollRanked As List(Of RobotProxy) = (From rbp0 As RobotProxy In PollOfTradeCandidates Where rbp0 IsNot Nothing Order By rbp0.Rank).ToList
                For Each rb1 In PollRanked
                    rbp = FindRobot(rb1)
                    If Not rbp Is Nothing Then
                        'Make sure that the max online robots is still valid before placing trades, prevent group from over extenind the limit
                        If Not Me.MaxRobotsAllowedOnlineAtOnceIsValid Then Exit For
                        ' Both checks leave the whole pass, not just the current group. Once any
                        ' candidate's group is over its limit, lower-ranked candidates in other
                        ' groups are not placed this pass.
                        If CType(rbp.Parent, RobotGroup).IsOverMaxRobotsAllowedTrading Then Exit For
                        response.Add(Me.PlaceRobotTrade(rbp))
                    End If
                Next

            End If

            Return response

        End Function

        ''' <summary>
        ''' Takes the entire root and processes it;
        ''' 1) Is clean in the marking process
        ''' 2) Calls the group to process all the robots within the group
        ''' 3) Returns the response
        ''' </summary>
        ''' <param name="r"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function ProcessRobotRoot(ByVal r As RobotGroupRoot) As RobotProcessingResponse

            Dim response As New RobotProcessingResponse

            ' Once a pass has marked robots, the root stays locked. Every later pass returns an
            ' empty response here until Locked is cleared. ProcessBackGroundService checks the
            ' same flag before it calls in.
            If r.Locked Then Return response

            'First validate that the root can process the information:

            'Make sure that all old trades have been removed
            Me.RemoveExpiredOrCancelledRobotOrdersPassively()

            'Make sure that the list of open trades is in sync with the robots besides on startup.
            Me.ReconcileRobotsCurrentlyTrading()
            'Loop through robot targets that required processing.
            Me.RefreshOrderListForAllRobotsWithPendingTargets(r)

            'Optimization Section
            If Me.MaxRobotsAllowedOnlineAtOnceIsValid = False Then Return response
            ' The housekeeping above has already run when the online limit check returns early.
            ' Only the marking is skipped. MarkAsClean clears earlier marks before any robot is
            ' marked again.
            r.MarkAsClean()

            ' The root's own validity, goals and market conditions must pass before any group is
            ' processed.
            response = Me.GetValidityOfGroupProcessing(r) 'Validates overall configuration and if robot processing can start
            If response.Continue = False Then Return response

            ' The count is read once. If groups are removed during the loop, the failing index is
            ' swallowed in the loop body.
            Dim RootChildCount As Integer = r.Items.Count()

            ' Groups run concurrently and may add to the shared response from several threads. An
            ' exception in one group is swallowed so the rest still finish.
            Parallel.For(0, RootChildCount, Sub(i)

                                                Try
                                                    Dim rg As RobotGroup = r.Items(i)

                                                    If Not rg Is Nothing Then
                                                        response.Add(ProcessRobotGroup(rg))
                                                    End If

                                                Catch
                                                End Try

                                            End Sub)
            'Now take each robot that was marked for processing and add it to the response for order processing.
            'this means that the robot root will be sent the response for ndr rotuing or direct
            'Which is based on previous solutions that were far too slow for real-time trading response
            'be extremely careful when adding logic to this section.

            'Applies to 113 and 122(release). The group filters the targets thus skewing the total number of targets marked.
            'Robot collection was contaminated with robots that are not supposed to be allowed to trde. 
            If response.HasRobotsMarked = False Then Return response

            'Now lock the root down with the datarouter
            r.Locked = True
            'Pass the robots now marked for trade
            response.RobotRoot = r

            Return response

        End Function

        ''' <summary>
        ''' The group's validation response also collects its robots' results. A group over its
        ''' trading limit processes no robots. A processing style other than the two below leaves
        ''' all robots unprocessed.
        ''' </summary>
        Private Function ProcessRobotGroup(ByVal r As RobotGroup) As RobotProcessingResponse
            Dim response As RobotProcessingResponse
            'Insures that the robot group can be processed
            response = Me.GetValidityOfGroupProcessing(r)
            If response.Continue = False Then Return response

            If r.IsOverMaxRobotsAllowedTrading Then
                response.Continue = False
                Return response
            End If
            If response.Continue = False Then Return response

            Dim rbCount As Integer = r.Items.Count
            Select Case r.SettingsGroup.Group_Processing_Style

                Case RobotGroupConfiguration.EnumGroupProcessingStyle.Process_in_Parallel
                    ' Robots in the group run concurrently, and failures are swallowed per robot.
                    Parallel.For(0, rbCount, Sub(i)
                                                 Try
                                                     Dim rb As Robot = r.Items(i)
                                                     If Not rb Is Nothing Then response.Add(ProcessRobot(rb))
                                                 Catch
                                                 End Try
                                             End Sub)

                Case RobotGroupConfiguration.EnumGroupProcessingStyle.Process_One_by_One
                    ' One by one runs in ascending rank order. Each robot's failure is swallowed
                    ' so the rest still run.
                    Call (From rb As Robot In r.Items Where Not rb Is Nothing Order By rb.Rank).ToList.ForEach(Sub(rb)
                                                                                                                    Try
                                                                                                                        response.Add(ProcessRobot(rb))
                                                                                                                    Catch
                                                                                                                    End Try
                                                                                                                End Sub)
            End Select

            Return response

        End Function

        Private Function ProcessRobot(ByVal r As Robot) As RobotProcessingResponse
            ' The mark is cleared first so that only robots passing this validation stay marked.
            ' Robots that are not Online return an empty response and stay unmarked.
            r.MarkForOrderProcessing = False
            Dim response As New RobotProcessingResponse
            If r.RobotStatus = RobotBase.EnumRobotStatus.Online Then response = Me.GetValidityOfGroupProcessing(r)
            Return response
        End Function

        ''' <summary>
        ''' Non-robot items send no order or quote. A robot sends its model order, and sends its
        ''' quote only when it supports conditions from the order quote.
        ''' </summary>
        Private Function ValidateMarketConditions(ByVal r As RobotBase) As MarketConditionStatus
            Dim ConditionRequest As New MarketConditonRequestArgument(Nothing)
            Dim ConditionStatus As New MarketConditionStatus
            With ConditionRequest
                .Items = New MarketCondition() {r.MarketConditions}
                If r.IsRobot Then
                    If r.SupportsConditionFromOrderQuote Then .Quote = CType(r, Robot).Order.Quote
                    .Order = CType(r, Robot).Order
                End If
                .ContextRoute = Me.Master.DataSourceContext.Route
                .RobotGUID = r.ItemGUID
                .IsRobot = r.IsRobot
            End With

            ConditionStatus.Errors.Add(Me.Master.Applications.Conditions.GetConditionStatus(ConditionRequest).Errors)

            Return ConditionStatus

        End Function

        Private Sub PopulateProcessResponse(ByVal response As RobotProcessingResponse, ByVal er As Errors)
            ' Expects at least one error, and only the first Problem is reported.
            response.Reasons.Add(er(0).Problem)
        End Sub

        Private Sub PopulateProcessResponse(ByVal response As RobotProcessingResponse, ByVal a As BaseAbstract)
            PopulateProcessResponse(response, CType(a, SuperBaseAbstract).Errors)
        End Sub

        ''' <summary>
        ''' This portion of the class validates if the robot is worth processing based on certain predetermined factors.
        ''' </summary>
        ''' <param name="r"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetValidityOfGroupProcessing(ByVal r As RobotBase) As RobotProcessingResponse

            Dim response As New RobotProcessingResponse

            response.Continue = False

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'PHASE 1 Immediate conditions that trancend the order logic
            'Ensures the robot is valid
            If Not r.IsValid Then
                Me.PopulateProcessResponse(response, CType(r, BaseAbstract))
                Return response
            End If

            ' Once a profit or loss goal is met, the item stops here on every pass.
            If r.ProfitOrLossGoalsMet Then
                response.Reasons.Add("Profit goal or loss target stopped trading.")
                Return response
            End If

            Dim MarketConditionStatus As MarketConditionStatus = New MarketConditionStatus
            If r.MarketConditions.HasConditions Then

                MarketConditionStatus = Me.ValidateMarketConditions(r)
                If MarketConditionStatus.HasErrors Then
                    Me.PopulateProcessResponse(response, MarketConditionStatus.Errors)
                    Return response
                End If

            Else
                ' An item without conditions passes this phase unless it requires them.
                If r.RequiresMarketConditions Then
                    response.Reasons.Add("Market conditions required.")
                    Return response
                End If
            End If

            'Are Model Order Required?
            If r.RequiresModelOrder Then

                'Confirms that the basic attributes on the robots order have been populated before proceeding to process.
                If CType(r, Robot).Order.IsValid Then

                Else
                    PopulateProcessResponse(response, CType(r, Robot).Order)
                    Return response
                End If

                'These rules find complementary rules residing in the group that trickled down to the robot level
                If TypeOf r Is Robot Then
                    'Can group over-ride this robots settings.
                    CType(r, Robot).ApplyRulesFromGroup()
                End If

                'It activates the robot to be processed for trades and then passes the information to be placed in a response
                r.MarkForOrderProcessing = True
                response.RobotsMarkedAsCandidates += 1

            End If

            response.Continue = True

            Return response

        End Function

        ''' <summary>
        ''' Always returns a router, and its Data stays Nothing unless a pass produced robot data. A
        ''' locked root is not processed.
        ''' </summary>
        Friend Overrides Function ProcessBackGroundService() As DataRouter

            Dim DataActionUpdate As New DataRouter(garleDor.Data.DataContainers.DataPoolManager.EnumServicesSubTypes.NDR_ROBOT_Processing,
                                                   Nothing,
                                                   garleDor.Data.DataContainers.DataRouter.EnumDataRouterType.System_Processor)

            If Me.Items.Count > 0 Then
                'Process does other logic when processing the robots delegating them to groups under the root
                'to verify validty rules and direction. An group in parallel will process all robots in parallel, until this point                
                'the operation here will not proceed to process. A status call will hang and cause too many threads on the rtg 
                'stability.
                If Not CType(Me.Items(0), RobotGroupRoot).Locked Then
                    Dim Response As RobotProcessingResponse = Me.ProcessRobotRoot(CType(Me.Items(0), RobotGroupRoot))

                    If Response.HasRobotData Then
                        DataActionUpdate.Data = Response.RobotRoot

                    End If
                End If
            End If

            Return DataActionUpdate

        End Function

        Public Event OnNavigateToRobotGroups()
        Friend Sub NavigateToRobotGroups()
            RaiseEvent OnNavigateToRobotGroups()
        End Sub

        Friend Function PlaceRobotTrade(ByVal r As Robot) As RobotProcessingResponse
            Return Me.PlaceRobotTrade(r, False, True)
        End Function

        Friend Function PlaceRobotTrade(ByVal r As Robot, ByVal StripEntryConditions As Boolean, ByVal AssociateRobot As Boolean) As RobotProcessingResponse

            Dim o As New Order
            ' Save and Load build a separate Order, so the robot's model order is never the one
            ' placed and keeps its entry conditions.
            o.Load(r.Order.Save) 'A copy of the order for the robot is created
            If StripEntryConditions Then o.StripEntryOrderConditions() 'Strips the conditions from the copied order

            Dim response As New RobotProcessingResponse

            'Resets all the IDs on the order.
            o.ResetAllIDs()

            If AssociateRobot Then
                'Gets the order ready to be associated to the robot.
                'Associates the order in the response to the robot.
                With o
                    .RobotGUID = r.ItemGUID
                    .OrderOrigin = Order.EnumOrderOrigin.Robot
                    ' Example: with MaxTradeOpenTime 30, an order placed at 10:00 local time
                    ' expires at 10:30. The expiry only applies when UseExpires is set.
                    .Expires = Now.AddMinutes(r.SettingsLocal.MaxTradeOpenTime)
                    .UseExpires = r.SettingsLocal.UseMaxTradeOpenTimeExpiration
                    .SyncIDInfo()
                End With

                'Associates the order with the robot
                'Form the order for the robot as necessary
                With r
                    .SetEnterExitOrders(o)
                    ' The robot stays Trade_Pending until an order response moves it to Trading in
                    ' ProcessOrderResponse.
                    .RobotStatus = RobotBase.EnumRobotStatus.Trade_Pending
                    .TimeStamp()

                    .Root.MarkIsDirty()

                End With
            Else
                'We are replacing a trade and need to conitnue reporting the same bucket.
            End If

            o.Reset()
            'Place the trade
            Me.Master.Applications.Order.PlaceOrder(o)
            ' An exception from PlaceOrder reaches the caller before this flag is set.
            response.HasTradesPlaced = True
            Return response

        End Function

        Private Function GetLinkedOrderList(ByVal ol As List(Of OrderList)) As List(Of OrderList)
            Return ol.ToList
        End Function

        Private Sub CalculateRobotPostTradePerformance(ByVal r As Robot)

            'Reduces the lines of code that need to be extended in scoping.
            CalculateRobotPostTradePerformance(r, False)

        End Sub

        ''' <summary>
        ''' With IsOrphan False, a robot orphaned by its order style first books a zero result and
        ''' runs orphan handling. Accounting still follows if allowed.
        ''' </summary>
        Private Sub CalculateRobotPostTradePerformance(ByVal r As Robot, ByVal IsOrphan As Boolean)

            If Not IsOrphan Then
                If r.IsOrphanByOrderStyle Then
                    With r
                        .TimeStamp()
                        .IncrementWinLoss(Decimal.Zero)
                        .ProcessPostTradeOrphan()
                    End With
                End If
            End If

            'It makes perfect sense that the robot closed on the largest ampunt of trades in the orderlists, and it makes perfect sense that this the appropriate orderlist to take the largerer ampunt from
            'Decimal functions are being used to controll the risk of exceptions occurring when an integer overflow ocurrs.
            If IsOrphan OrElse r.CanUpdateWinLossAccounting Then
                'Takes the largest amount of trades in orderlist and based on the percentage of exit volume vs entering volume takes that ratio of the entering value to calculate the profit
                Dim IntraDay As IntradayDetails = Me.Master.Applications.Order.CalculateWinLoss(r.OrdersEntering, r.OrdersExiting, r.LastTradeTime)

                With r
                    .TimeStamp()

                    ' The result is booked before any state change, and it is booked for offline
                    ' robots too.
                    .IncrementWinLoss(IntraDay.IntradayMarketValue)

                    Dim PostTradeAction As RobotLocalConfiguration.EnumPostTradeAction = r.SettingsLocal.SuccessfulTradeAction

                    'Override the successful trade action of NEW but only if it is not achieving this target
                    'This is because when PLACE ONLINE is used it skips this target to prevent a WIN block from placing the trades. This logic overrides this error if every other calcualation fails from placing a trade online
                    'which 99% of the time is acorrect.
                    If .Root.SettingsGlobal.WinningTradeIsGreaterThan > Decimal.Zero AndAlso
                       IntraDay.IntradayMarketValue > .Root.SettingsGlobal.WinningTradeIsGreaterThan Then
                        ' A result counts as a win only when the threshold is above zero and the
                        ' value is strictly greater. With a threshold of 100, exactly 100 takes
                        ' the other branch, and a threshold of 0 sends every result there. Offline
                        ' robots keep their state in both branches.
                        If Not r.IsOffline Then
                            ' A robot closing its position is always taken offline, whatever
                            ' action is configured.
                            If r.IsClosingPosition Then PostTradeAction = RobotLocalConfiguration.EnumPostTradeAction.Take_Offline
                            Select Case PostTradeAction
                                Case RobotLocalConfiguration.EnumPostTradeAction.Place_Online
                                    .PlaceOnlineByForceOrTakeOffline()

                                Case RobotLocalConfiguration.EnumPostTradeAction.Take_Offline
                                    .TakeOffline()

                                Case RobotLocalConfiguration.EnumPostTradeAction.Dock
                                    .Dock()
                            End Select
                        End If

                    Else
                        If Not r.IsOffline Then

                            Dim lvl As Decimal = r.Rank

                            ' Past the failed-trade limit the robot goes offline. Otherwise it is
                            ' placed back online, or taken offline when it is closing its
                            ' position.
                            If r.FailedTradeIsExceeeded Then
                                .TakeOffline()
                            Else

                                'FAILED TRADE HELD the current level of trade.
                                PostTradeAction = RobotLocalConfiguration.EnumPostTradeAction.Place_Online

                                If r.IsClosingPosition Then PostTradeAction = RobotLocalConfiguration.EnumPostTradeAction.Take_Offline
                                Select Case PostTradeAction
                                    Case RobotLocalConfiguration.EnumPostTradeAction.Place_Online
                                        .PlaceOnlineByForceOrTakeOffline()

                                    Case RobotLocalConfiguration.EnumPostTradeAction.Take_Offline
                                        .TakeOffline()

                                    Case RobotLocalConfiguration.EnumPostTradeAction.Dock
                                        .Dock()
                                End Select

                            End If

                        End If

                    End If

                End With

            End If

        End Sub

        ''' <summary>
        ''' Non-robot orders and responses for unknown robots are ignored. A cancelled response only
        ''' triggers orphan handling. Any other response is booked as entering or exiting.
        ''' </summary>
        Friend Sub ProcessOrderResponse(ByVal Response As OrderList, ByVal OriginalOrder As OrderBase, ByVal ParentOrderIsKnownAndEmpty As Boolean)

            If OriginalOrder.IsRobotOrder Then
                Dim r As Robot = FindRobot(OriginalOrder.RobotGUID)
                If Not r Is Nothing Then

                    If Response.IsCancelled Then
                        With r
                            .TimeStamp()
                            .ProcessPostTradeOrphan()
                        End With
                    Else

                        'Finishes LOADIng THE BASIC ROBOT CONFIGURATION
                        If Not r.IsDocked Then r.RobotStatus = RobotBase.EnumRobotStatus.Trading
                        ' A docked robot keeps its status. Later queue lookups for this robot use
                        ' the account of the order that produced this response.
                        r.OrderAccountID = OriginalOrder.accountID

                        If Response.IsEnteringTrade Then
                            'Adda time stamp to when the last entering trade occurred so that the profit name is incrmented only when an ENTRY MAKES new trades. 

                            'Calculations are run with a URGENT SELECTION TO ENSRE that win loss CALCULATION WHICH CRITCAL

                            'If it is a enter trade process post trade orphan if it is the first response processed
                            If r.OrdersEntering.Count = 0 Then CType(r.Parent, RobotGroup).ProcessAfterEntryTradeAction(r)
                            r.OrdersEntering.Add(Response.Copy)
                            r.IncrementEntringTrade()
                        Else
                            'For the time being, we will consider every order response 
                            'that we are not trying to enter an order for, then we will conside that robot is being closed
                            r.OrdersExiting.Add(Response.Copy)
                            r.IncrementExitingTrade()
                        End If

                        ' A robot is treated as finished when the caller knows the parent order is
                        ' empty, or when none of its queued orders can still execute. It is then
                        ' handed to the root for orderlist binding before its result is booked.
                        If ParentOrderIsKnownAndEmpty OrElse Not HasOrdersInQueueThatCanBeExecuted(r) Then
                            'Since the trade had positions closed it no longer has a need to be reconciled.
                            RobotRoot.AddToRequireOrderlistBindingIfNeed(r)

                            ' Passing True skips the IsOrphanByOrderStyle step and books win and
                            ' loss even when CanUpdateWinLossAccounting is False.
                            CalculateRobotPostTradePerformance(r, True)
                            r.TimeStamp()

                            CType(r.Parent, RobotGroup).ProcessAfterExitTradeAction(r)
                        End If

                    End If


                End If
            End If

        End Sub

        Private Sub RobotRoot_ClosePosition(ByVal r As Robot) Handles RobotRoot.OnClosePosition
            ClosePosition(r)
        End Sub

        Private Sub PerformanceMetricChanged() Handles RobotRoot.OnPerformanceMetricChange
            RaiseEvent OnPerformanceMetricChange()
        End Sub

        Private Sub CreatePlaceOnline(ByVal r As Robot) Handles RobotRoot.OnReAttachRequest
        End Sub

        ''' <summary>
        ''' Runs when a robot goes offline. Its unprocessed orders are marked while enumerating and
        ''' removed in one step afterwards, so the queue is not changed mid-loop. Its orderlist
        ''' subscriptions are then dropped.
        ''' </summary>
        Private Sub PlaceOfflineOrphan(ByVal r As Robot) Handles RobotRoot.OnRobotPlacedOffline

            Dim ModelOrderRemoved As Boolean

            Dim DataPool As DataPool = Me.Master.DataManager.PoolOfOrderQue(r.OrderAccountID)

            If CType(DataPool.Items, garleDor.Data.DataContainers.GSObservableCollection).Count > 0 Then
                For Each o As Order In CType(DataPool.Items, garleDor.Data.DataContainers.GSObservableCollection)
                    If o.IsUnProcessedRobotOrder(r.ItemGUID) Then
                        o.MarkForRemoval()
                        ModelOrderRemoved = True
                    End If
                Next
                If ModelOrderRemoved Then DataPool.RemoveAllByMarkedForRemoval()
            End If

            Me.UnSubscribeOrderAssociatedwithRobot(r)

        End Sub

        ''' <summary>
        ''' The imbalance is computed from entering and exiting orders before queued orders are
        ''' cancelled. Each imbalanced order is then closed. The alert is raised in both branches.
        ''' </summary>
        Friend Sub ClosePosition(ByVal r As Robot)

            If r.OrdersEntering.Any Then

                Dim olOrderImbalance As List(Of OrderList) = Me.Master.Applications.Order.GetDistinctOrderImbalance(r.OrdersEntering, r.OrdersExiting)

                'We now have a selection of open trades from the r.
                'Collected and delegated to cancel the order
                'We have a problem here since orders are not canceblled. We are posting a close.
                Me.CancelAllOrdersPerRobot(r) 'REMOVE THE ORDER FROM ROBOT OPERATION, THE ROBOT HAS NO OPEN POSISTION SO IT HAS SIMPLY CLOSED IT

                If Not olOrderImbalance Is Nothing Then olOrderImbalance.ForEach(Sub(o) Me.Master.Applications.Order.CloseOrder(o.ConvertToOrder, True))

            Else
                Me.CancelAllOrdersPerRobot(r)
            End If

            Me.Master.Applications.Messaging.AlertActivity(ActivityEvent.EnumActivityEventType.Robot_Position_Closed, r)

        End Sub

        ''' <summary>
        ''' True means robot trading was started and False means it was stopped. The alert is raised
        ''' either way, and robots are taken offline only when the matching setting is on.
        ''' </summary>
        Private Sub RobotsStartedStopped_StopAllRobots(ByVal Action As Boolean) Handles ConfigRobot.OnRobotEnabledStateChanged
            If Action Then
                'START
                'IF THIS SETTING IS SELECTED THEN WE EMPTY OUT THE ROTOR TO INSURE NONE OF THE ROBTOS ARE ONLINE IN CASE THE PREVIOuS SETTING THEY RAN WAS DEPLOYED AT MARKET CLOSE VERSUS SYSTEM SHUTDOWN.
                If RobotRoot.SettingsGlobal.TakeAllRobotsOfflineWhenStarting Then
                    ' Start and stop use TakeOfflineByUI, while TakeAllRobotsOffline calls
                    ' TakeOffline.
                    RobotRoot.TakeOfflineByUI()
                End If
                Me.Master.Applications.Messaging.AlertActivity(ActivityEvent.EnumActivityEventType.All_robots_online)
            Else
                'STOP

                'Take robots offline when stopping mode.
                If RobotRoot.SettingsGlobal.TakeAllRobotsOfflineWhenStopping Then
                    RobotRoot.TakeOfflineByUI()
                End If

                Me.Master.Applications.Messaging.AlertActivity(ActivityEvent.EnumActivityEventType.All_robots_taken_offline)

            End If

        End Sub

        Public Function IgnoreGlobalConditionForRobots() As Boolean
            ' Global conditions are ignored until Start has set the root.
            If RobotRoot Is Nothing Then Return True
            Return RobotRoot.SettingsGlobal.IgnoreSystemWideGlobalConditionForAllRobots
        End Function

        Friend Sub UnSubscribeOrderAssociatedwithRobot(ByVal RobotGUID As String,
                                                       ByVal AccountID As String)
            'This code will scan all Orderlist and Order pools and destroy all necessary handles.
            'It will also dump the request for the robot as well as for the order.
            Me.Master.DataManager.PoolOfOrderListRequest.UnSubscribeOnly(RobotGUID)

            ' Without an account, every OrderList pool is scanned for the GUID.
            If AccountID = Nothing Then
                Me.Master.DataManager(garleDor.Data.DataContainers.DataPoolManager.EnumServicesSubTypes.OrderList).ToList.ForEach(Sub(o) o.Value.UnSubscribeOnly(RobotGUID))
            Else
                Me.Master.DataManager.PoolOfOrderList(AccountID).UnSubscribeOnly(RobotGUID)
            End If

        End Sub

        Friend Sub UnSubscribeOrderAssociatedwithRobot(ByVal RobotGUID As String)
            UnSubscribeOrderAssociatedwithRobot(RobotGUID, Nothing)
        End Sub

        Friend Sub UnSubscribeOrderAssociatedwithRobot(ByVal r As Robot)
            UnSubscribeOrderAssociatedwithRobot(r.ItemGUID, r.OrderAccountID)
        End Sub

        ''' <summary>
        ''' Recalculates the performance data through the memory sensor class.
        ''' The following are met:
        ''' 1) Profit and loss are updated.
        ''' 2) Timestamps are updated and validated.
        ''' 3) Robots are reset
        ''' 4) LastTradeTime timestamp is set to prevent orphans.
        ''' NOTE: Only the target robots that have bindings updated are called and not the entire group root
        ''' Because we do not know at what point the woriking data set sorts and the target set is delivered
        ''' Therefore the sort effect causes the targets to be delivered to the next trade in the shitting process.
        ''' </summary>
        ''' <param name="r"></param>
        ''' <remarks></remarks>
        Private Sub RefreshOrderListForAllRobotsWithPendingTargets(ByVal r As RobotGroupRoot)

            ' Entries still at an executed price of 0 are refreshed from the live orderlist. When
            ' no orderlist is found, one is requested again under the robot's GUID. Robots that
            ' can now be accounted, and GUIDs whose robot is gone, are dropped from the pending
            ' list and unsubscribed.
            If r.HasOrderlistBindingsPending Then
                Dim ForRemoval As New List(Of String)
                ' Removals are deferred until after the loop so the pending list is not changed
                ' while it is enumerated.
                For Each robotguid In r.ListOfRobotsThatRequireAlignmentwithLiveOrderList
                    Dim rb As Robot = r.FindByGUID(robotguid)

                    If rb Is Nothing Then

                        ForRemoval.Add(robotguid)

                    Else

                        If rb.OrderEnterExitStyle = Robot.EnumOrderEnterExistStyle.EnteringAndExiting OrElse
                            rb.OrderEnterExitStyle = Robot.EnumOrderEnterExistStyle.EnteringOnly Then

                            If rb.OrdersEntering.Any Then
                                rb.OrdersEntering.ForEach(Sub(o As OrderList)
                                                              If o.executedPrice = 0 Then
                                                                  Dim key As String = o.orderNum
                                                                  Dim accountID As String = rb.OrderAccountID
                                                                  Dim UpdatedOl As OrderList = Me.Master.Applications.Order.GetOrderlist(accountID, key)

                                                                  If UpdatedOl Is Nothing Then
                                                                      Me.Master.DataManager.AddToRequest(New OrderListRequest(New Account(accountID, o.BrokerID)), rb.ItemGUID)
                                                                  Else
                                                                      ' Only a filled update replaces the local copy. An
                                                                      ' unfilled one leaves the entry at 0 for the next
                                                                      ' pass.
                                                                      If UpdatedOl.executedPrice > 0 Then o.CopyFrom(UpdatedOl)
                                                                  End If
                                                              End If
                                                          End Sub)
                            End If

                        End If

                        If rb.OrderEnterExitStyle = Robot.EnumOrderEnterExistStyle.EnteringAndExiting Or
                            rb.OrderEnterExitStyle = Robot.EnumOrderEnterExistStyle.ExitingOnly Then
                            If rb.OrdersExiting.Any Then
                                rb.OrdersExiting.ForEach(Sub(o As OrderList)
                                                             If o.executedPrice = 0 Then
                                                                 Dim key As String = o.orderNum
                                                                 Dim accountID As String = rb.OrderAccountID
                                                                 Dim UpdatedOl As OrderList = Me.Master.Applications.Order.GetOrderlist(accountID, key)

                                                                 If UpdatedOl Is Nothing Then
                                                                     Me.Master.DataManager.AddToRequest(New OrderListRequest(New Account(accountID, o.BrokerID)), rb.ItemGUID)
                                                                 Else
                                                                     If UpdatedOl.executedPrice > 0 Then o.CopyFrom(UpdatedOl)
                                                                 End If
                                                             End If
                                                         End Sub)
                            End If

                        End If

                        If rb.CanUpdateWinLossAccounting Then
                            CalculateRobotPostTradePerformance(rb)

                            ForRemoval.Add(rb.ItemGUID)
                        End If

                    End If
                Next

                If ForRemoval.Any Then
                    ForRemoval.ForEach(Sub(robotguid)
                                           r.ListOfRobotsThatRequireAlignmentwithLiveOrderList.Remove(robotguid)
                                           Me.UnSubscribeOrderAssociatedwithRobot(robotguid)
                                       End Sub)
                End If


            End If

        End Sub

        ''' <summary>
        ''' Entry conditions are stripped from the placed copy only, and the robot's model order
        ''' keeps them.
        ''' </summary>
        Friend Sub PlaceRobotNow_IgnoreEntryConditions(r As Robot)
            Me.PlaceRobotTrade(r, True, True)
        End Sub

        ''' <summary>
        ''' Orders already partially processed by a group are never cancelled here.
        ''' </summary>
        Friend Sub CancelRobotOrderNotGroupPartiallyProcessed(ByVal o As Order)
            If o.GroupPartiallyProcessed Then Exit Sub
            If o.IsRobotOrder Then CancelRobotOrder(o)
        End Sub

        ''' <summary>
        ''' Records a copy for reconciliation and marks the queued order itself Cancelled.
        ''' </summary>
        Friend Sub CancelRobotOrder(ByVal o As Order)
            Me.RobotSwitches.RobotOrdersCancelled.Add(o.Copy)
            o.orderStatus = Order.EnumOrderStatus.Cancelled
        End Sub

        ''' <summary>
        ''' Every queued order carrying this robot's GUID is cancelled, whatever its origin.
        ''' </summary>
        Friend Sub CancelAllOrdersPerRobot(ByVal r As Robot)
            Me.Master.DataManager.PoolOfOrderQue(r.OrderAccountID).Items.Where(Function(o As Order) Not o Is Nothing AndAlso (o.RobotGUID = r.ItemGUID)).ToList.ForEach(Sub(o As Order) Me.CancelRobotOrder(o))
        End Sub

        Friend Function HasOrdersInQueueThatCanBeExecuted(ByVal r As Robot) As Boolean
            Return Me.Master.DataManager.PoolOfOrderQue(r.OrderAccountID).Items.Where(Function(o As Order) Not o Is Nothing AndAlso (o.RobotGUID = r.ItemGUID)).ToList.Where(Function(o As Order) o.IsExecutableOrder(True)).Any
        End Function

        Friend Function HasGroupPartiallyProcessed(ByVal r As Robot) As Boolean
            Return Me.Master.DataManager.PoolOfOrderQue(r.OrderAccountID).Items.Where(Function(o As Order) Not o Is Nothing AndAlso (o.RobotGUID = r.ItemGUID)).ToList.Where(Function(o As Order) o.GroupPartiallyProcessed).Any
        End Function

        ''' <summary>
        ''' Placing online is allowed only when no queued order of this robot has been partially
        ''' processed by its group.
        ''' </summary>
        Private Sub AllTradeAtOnce_Validation(ByRef PlaceTradesOnGroup As Boolean, ByVal r As Robot) Handles RobotRoot.OnValidateCanPlaceOnline
            PlaceTradesOnGroup = Not Me.HasGroupPartiallyProcessed(r)
        End Sub

        ''' <summary>
        ''' Reattachment is suggested only while the robot still has an order that can execute.
        ''' </summary>
        Private Sub CancelOnlyOneGroupAtOnce_Validation(ByRef PlaceTradesOnGroup As Boolean, ByVal r As Robot) Handles RobotRoot.OnValidateIsReattachmentSuggested
            PlaceTradesOnGroup = Me.HasOrdersInQueueThatCanBeExecuted(r)
        End Sub

        Private Sub ResetRobotSilently(ByVal rbid As String)
            Try
                Dim x As Robot = Me.RobotRoot.FindByGUID(rbid)
                If Not x Is Nothing Then x.Reset()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Operations by GUID report a missing robot through Errors with Data False rather than
        ''' throwing.
        ''' </summary>
        Public Function DockRobot(ByVal RobotGUID As String) As GenericResponse(Of Boolean)

            Dim Response As New GenericResponse(Of Boolean)

            Dim r As Robot = Me.FindRobot(RobotGUID)
            If r Is Nothing Then
                Response.Data = False
                Response.Errors.Add("Robot not found : " & RobotGUID)
            Else
                r.Dock()
                Response.Data = True
            End If

            Return Response

        End Function

        Public Function PlaceRobotOnline(ByVal RobotGUID As String) As GenericResponse(Of Boolean)

            Dim Response As New GenericResponse(Of Boolean)

            Dim r As Robot = Me.FindRobot(RobotGUID)
            If r Is Nothing Then
                Response.Data = False
                Response.Errors.Add("Robot not found : " & RobotGUID)
            Else
                If r.CanPlaceOnline Then
                    r.PlaceOnline()
                    Response.Data = True
                Else
                    Response.Data = False
                    Response.Errors.Add("Robot can't be placed online : " & RobotGUID)
                End If
            End If

            Return Response

        End Function

        Public Function UnDockRobot(ByVal RobotGUID As String) As GenericResponse(Of Boolean)

            Dim Response As New GenericResponse(Of Boolean)

            Dim r As Robot = Me.FindRobot(RobotGUID)
            If r Is Nothing Then
                Response.Data = False
                Response.Errors.Add("Robot not found : " & RobotGUID)
            Else
                If r.CanUnDock Then
                    r.UnDock()
                    Response.Data = True
                Else
                    Response.Data = False
                    Response.Errors.Add("Robot can't be undocked : " & RobotGUID)
                End If
            End If

            Return Response

        End Function

        Public Function TakeRobotOffline(ByVal RobotGUID As String) As GenericResponse(Of Boolean)

            Dim Response As New GenericResponse(Of Boolean)

            Dim r As Robot = Me.FindRobot(RobotGUID)
            If r Is Nothing Then
                Response.Data = False
                Response.Errors.Add("Robot not found : " & RobotGUID)
            Else
                If r.CanTakeOffline Then
                    r.TakeOffline()
                    Response.Data = True
                Else
                    Response.Data = False
                    Response.Errors.Add("Robot can't be taken offline : " & RobotGUID)
                End If
            End If

            Return Response

        End Function

        Public Function ResetRobot(ByVal RobotGUID As String) As GenericResponse(Of Boolean)

            Dim Response As New GenericResponse(Of Boolean)

            Dim r As Robot = Me.FindRobot(RobotGUID)
            If r Is Nothing Then
                Response.Data = False
                Response.Errors.Add("Robot not found : " & RobotGUID)
            Else
                If r.CanReset Then
                    r.Reset()
                    Response.Data = True
                Else
                    Response.Data = False
                    Response.Errors.Add("Robot can't be reset : " & RobotGUID)
                End If
            End If

            Return Response

        End Function

        Public Function ResetRobotPerformanceMetrics(ByVal RobotGUID As String) As GenericResponse(Of Boolean)

            Dim Response As New GenericResponse(Of Boolean)

            Dim r As Robot = Me.FindRobot(RobotGUID)
            If r Is Nothing Then
                Response.Data = False
                Response.Errors.Add("Robot not found : " & RobotGUID)
            Else
                ' Unlike the other operations, no Can check precedes this reset.
                r.ResetPerformanceMetrics()
                Response.Data = True
            End If

            Return Response

        End Function

        Public Function DockAllRobots() As GenericResponse(Of Boolean)
            Dim Response As New GenericResponse(Of Boolean)

            Try
                ' Data is set True first, so any exception from the root flips it to False and is
                ' recorded in Errors.
                Response.Data = True

                Me.RobotRoot.Dock()
            Catch ex As Exception
                Response.Data = False
                Response.Errors.Add(ex)
            End Try

            Return Response
        End Function

        Public Function UnDockAllRobots() As GenericResponse(Of Boolean)
            Dim Response As New GenericResponse(Of Boolean)

            Try
                Response.Data = True

                Me.RobotRoot.UnDock()
            Catch ex As Exception
                Response.Data = False
                Response.Errors.Add(ex)
            End Try

            Return Response
        End Function

        Public Function PlaceAllRobotsOnline() As GenericResponse(Of Boolean)
            Dim Response As New GenericResponse(Of Boolean)

            Try
                Response.Data = True

                Me.RobotRoot.PlaceOnline()
            Catch ex As Exception
                Response.Data = False
                Response.Errors.Add(ex)
            End Try

            Return Response
        End Function

        Public Function ResetAllRobotsPerformanceMetrics() As GenericResponse(Of Boolean)

            Dim Response As New GenericResponse(Of Boolean)

            Try
                Response.Data = True

                Me.RobotRoot.ResetPerformanceMetrics()
            Catch ex As Exception
                Response.Data = False
                Response.Errors.Add(ex)
            End Try

            Return Response

        End Function

        Public Function TakeAllRobotsOffline() As GenericResponse(Of Boolean)

            Dim Response As New GenericResponse(Of Boolean)

            Try
                Response.Data = True

                Me.RobotRoot.TakeOffline()
            Catch ex As Exception
                Response.Data = False
                Response.Errors.Add(ex)
            End Try

            Return Response

        End Function

    End Class
End Namespace
