' Keeps the tree of market conditions, loads and saves it, and evaluates conditions against
' quotes, times, news, scripts, formulas and add-in strategies. Start loads the tree from the IO
' store, or builds a global group and a custom group when none is stored, then raises OnStart.
' GetConditionStatus combines a list of sibling conditions through their boolean operators. It
' calls GetConditionStatusDirect for each one, and GetConditionStatusDirect calls
' GetConditionStatus again for enabled children, so the two recurse down the tree. Per-condition
' errors stay on each MarketCondition, while the returned status passes when its Errors collection
' is empty.
Option Explicit On 

Imports System.Collections.ObjectModel
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Interfaces
Imports garleDor.Response
Imports garleDor.Addin.AddInDataApplication


Namespace Core
<Serializable> Public NotInheritable Class ConditionApplication
    Inherits BaseApplication

    ''' <summary>
    ''' OnStart is raised by Start only after the conditions are loaded, so handlers can read
    ''' ConditionRoot.
    ''' </summary>
    Public Delegate Sub OnStartEventHandler()
    Public Event OnStart As OnStartEventHandler
    ''' <summary>
    ''' OnSaveChanges is raised by SaveChanges after the tree has been written to the store.
    ''' </summary>
    Public Delegate Sub OnSaveChangesEventHandler(Sender As ConditionApplication)
    Public Event OnSaveChanges As OnSaveChangesEventHandler
    ''' <summary>
    ''' OnConditionChanging is raised only through NotifyConditionChanging.
    ''' </summary>
    Public Delegate Sub OnConditionChangingEventHandler(Sender As ConditionApplication, c As MarketCondition)
    Public Event OnConditionChanging As OnConditionChangingEventHandler

    Public Sub New(e As MasterApplication)
        MyBase.New(e)
    End Sub


    ''' <summary>
    ''' Returns the first top-level condition in the custom group. If no item matches,
    ''' FirstOrDefault gives Nothing. A new detached MarketCondition is returned only when the
    ''' lookup throws.
    ''' </summary>
    Public Function GetCustomConditon() As MarketCondition
        Try
            Return ConditionRoot.Items.FirstOrDefault(Function(x As MarketCondition) x IsNot Nothing AndAlso x.ConditionGroup = MarketCondition.EnumConditionGroup.CustomActionsGroup)
        Catch
        End Try
        Return New MarketCondition
    End Function


    ''' <summary>
    ''' Unlike the custom lookup, this never returns Nothing. A missing global group yields a new
    ''' MarketCondition that is not added to ConditionRoot, so changes made to it are not kept.
    ''' </summary>
    Public Function GetGlobalConditon() As MarketCondition
        Try
            Dim ce As MarketCondition = ConditionRoot.Items.FirstOrDefault(Function(x As MarketCondition) x IsNot Nothing AndAlso x.ConditionGroup = MarketCondition.EnumConditionGroup.GlobalActionsGroup)
            If ce Is Nothing Then ce = New MarketCondition
            Return ce
        Catch
        End Try
        Return New MarketCondition
    End Function
    ''' <summary>
    ''' Builds the default tree when no store exists: two system groups that both combine with Or.
    ''' Only the global group is flagged IsGlobal, and SyncGlobalConditions later pushes that flag
    ''' to its children.
    ''' </summary>
    Private Sub InitConditions()
        Dim ce As New MarketCondition
        ConditionRoot.Clear()

        ce = New MarketCondition
        With ce
            .Title = "Global Conditions"
            .IsRootSystemType = True
            .ConditionGroup = MarketCondition.EnumConditionGroup.GlobalActionsGroup
            .ActionType = MarketCondition.EnumActionTypes.Or
            .IsGlobal = True
        End With
        ConditionRoot.Add(ce)

        ce = New MarketCondition
        With ce
            .Title = "Custom Conditions"
            .IsRootSystemType = True
            .ConditionGroup = MarketCondition.EnumConditionGroup.CustomActionsGroup
            .ActionType = MarketCondition.EnumActionTypes.Or
            .IsGlobal = False
        End With
        ConditionRoot.Add(ce)
    End Sub
    ''' <summary>
    ''' Creates an empty user-strategy root combined with Or. The ConditionRoot getter uses it when
    ''' no root has been set.
    ''' </summary>
    Public Function CreateNewRootCondition() As MarketCondition
        Dim ce As New MarketCondition
        With ce
            .ConditionGroup = MarketCondition.EnumConditionGroup.UserStrategyGroup
            .ActionType = MarketCondition.EnumActionTypes.Or
            .IsRootSystemType = True
        End With
        Return ce
    End Function

    Private _Condition As MarketCondition = Nothing

    ''' <summary>
    ''' The getter is lazy, so it never returns Nothing. Setting Nothing makes the next read create
    ''' a fresh empty root.
    ''' </summary>
    Public Property ConditionRoot As MarketCondition
        Set(value As MarketCondition)
            _Condition = value
        End Set
        Get
            If _Condition Is Nothing Then
                _Condition = CreateNewRootCondition()
            End If
            Return _Condition
        End Get
    End Property

    ''' <summary>
    ''' Evaluates the global group's children for a quote with no order. IsEntering decides which
    ''' global conditions run, according to their GlobalType.
    ''' </summary>
    Public Function GetGlobalConditionStatus(q As Quote, IsEntering As Boolean, ContextRoute As EnumDataSourceRoute) As MarketConditionStatus
        Dim request As New MarketConditonRequestArgument(CType(Nothing, Order))
        With request
            .Quote = q
            .ContextRoute = ContextRoute
            .Items = GetGlobalConditon.Items
            .IsEntering = IsEntering
        End With
        Return GetConditionStatus(request)
    End Function

    ''' <summary>
    ''' Filters the items, orders them by Priority, and evaluates each one in turn. Each evaluated
    ''' item adds an (operator, valid) pair to bResultsProcessing, and ProcessOperatorResult folds
    ''' the pairs into status. Failures of single items are written to each item's Errors, not to
    ''' status.
    ''' </summary>
    Public Function GetConditionStatus(c As MarketConditonRequestArgument) As MarketConditionStatus
        Dim status As New MarketConditionStatus
        Try
            If c.Items IsNot Nothing AndAlso c.Items.Count > 0 Then
                Dim bResult As CommonShared.EnumBooleanOperatorTypes
                Dim AtLeastOneRanAndIsTrue As Boolean = False
                Dim CanRun As Boolean = True
                Dim bResultsProcessing As New List(Of KeyValuePair(Of CommonShared.EnumBooleanOperatorTypes, Boolean))
                Dim lLinkStrategyResults As List(Of BasicResponse)
                Dim m As MarketConditionStatus
                Dim valid As Boolean
                ' Data_Mining items are left out here because their parent runs them through
                ' ApplyActions.
                c.Items.Where(
                    Function(x As MarketCondition)
                        Return x.IsEnabled AndAlso x.ConditionType <> MarketCondition.EnumConditionTypes.Data_Mining AndAlso x.HasRealConditions

                    End Function).OrderBy(Function(x As MarketCondition) x.Priority).ToList.ForEach(
                    Sub(x As MarketCondition)

                        ' MarketCondition.CanProcessType decides from the item's operator and the
                        ' results gathered so far whether the item is still evaluated.
                        If x.IsEnabled AndAlso MarketCondition.CanProcessType(x.BooleanOperator, bResultsProcessing) Then
                            CanRun = True

                            ' A global item with NotSet or CheckWhenEnterIdea runs only when
                            ' entering. One with CheckWhenDoneWithIdea runs only when not
                            ' entering. Other global types leave CanRun True.
                            If x.IsGlobal Then
                                Select Case x.GlobalType
                                    Case MarketCondition.EnumGlobalTypesApply.NotSet, MarketCondition.EnumGlobalTypesApply.CheckWhenEnterIdea
                                        CanRun = c.IsEntering
                                    Case MarketCondition.EnumGlobalTypesApply.CheckWhenDoneWithIdea
                                        CanRun = Not c.IsEntering
                                End Select
                            End If

                            ' Linked Data_Mining children run before the parent itself. If any of
                            ' them reports errors, all their errors are copied to x. The parent is
                            ' then recorded as false under its own operator and is not evaluated.
                            If CanRun AndAlso x.Items.Any(Function(a As MarketCondition) a.ConditionType = MarketCondition.EnumConditionTypes.Data_Mining) Then
                                lLinkStrategyResults = New List(Of BasicResponse)
                                x.Items.Where(Function(a As MarketCondition) a.ConditionType = MarketCondition.EnumConditionTypes.Data_Mining).ToList.ForEach(
                                Sub(linkedCondition As MarketCondition)
                                    lLinkStrategyResults.Add(ApplyActions(c, x, linkedCondition))

                                End Sub)

                                If lLinkStrategyResults.Any(Function(ee As BasicResponse) ee.HasErrors()) Then
                                    lLinkStrategyResults.ForEach(Sub(j As BasicResponse)
                                                                     x.Errors.AddRange(j.Errors)
                                                                 End Sub)
                                    CanRun = False
                                    bResult = x.BooleanOperator
                                    bResultsProcessing.Add(New KeyValuePair(Of CommonShared.EnumBooleanOperatorTypes, Boolean)(bResult, False))
                                End If
                                lLinkStrategyResults.Clear()
                            End If

                            If CanRun Then
                                If MarketCondition.CanProcessType(x.BooleanOperator, bResultsProcessing) Then
                                    m = GetConditionStatusDirect(x, c.Quote, c.ContextRoute, c)
                                    ' An ignored result adds no pair and leaves the timestamp and
                                    ' the previous errors untouched, so it does not affect the
                                    ' combined outcome.
                                    If Not m.IgnoreProcessing Then
                                        x.StampLastProcessed()
                                        ' Clearing first means x.Errors holds only the errors of
                                        ' this run.
                                        x.Errors.Clear()
                                        valid = m.Valid()
                                        If Not valid Then x.Errors.AddRange(m.Errors)

                                        bResult = x.BooleanOperator
                                        bResultsProcessing.Add(New KeyValuePair(Of CommonShared.EnumBooleanOperatorTypes, Boolean)(bResult, valid))

                                        If bResult = CommonShared.EnumBooleanOperatorTypes.Or AndAlso valid Then AtLeastOneRanAndIsTrue = True

                                        ' The sibling rule receives the full sibling collection,
                                        ' this result and the results so far, so it can change how
                                        ' later siblings are processed.
                                        If x.ConditionValidateBehavior = MarketCondition.EnumValidationBehavior.Parent_Disable_Sibling Then
                                            x.ApplyDisableSiblingBehaviorRule(
                                                CType(c.Items, ObservableCollection(Of MarketCondition)),
                                                m, bResultsProcessing)

                                        End If

                                    End If
                                End If
                            End If
                        End If
                    End Sub)
                ' With no eligible items nothing is added, and an empty list leaves status without
                ' errors, which counts as passing.
                ProcessOperatorResult(bResultsProcessing, status)
            End If
        Catch ex As Exception
            ' An exception discards the pairs gathered so far and fails the whole list with one
            ' message.
            status.Errors.Add("Exception " & ex.Message)
        End Try
        Return status
    End Function

    ''' <summary>
    ''' Evaluates a linked Data_Mining condition for SourceStrategy. The request holds only the
    ''' target and is tagged with the source's GUID. When the target passes, its output value is
    ''' written into the source input's property named by the target's Target_Property. The returned
    ''' response carries the target's errors, or the exception if one was thrown.
    ''' </summary>
    Private Function ApplyActions(Request As MarketConditonRequestArgument, SourceStrategy As MarketCondition, TargetStrategy As MarketCondition) As BasicResponse
        Try
            Dim r As New MarketConditonRequestArgument(New MarketCondition() {TargetStrategy}, Request.Quote, Request.ContextRoute, Request.Order, SourceStrategy.ItemGUID)

            Dim results As MarketConditionStatus = GetConditionStatusDirect(TargetStrategy, Request.Quote, Request.ContextRoute, r)
            If results.Valid Then


                Dim propertyOutput As PropertyExtensionOutput = CType(results.DataResult, PropertyExtensionOutput)
                ' Both inputs are loaded before the null check, so the check sees the objects as
                ' loading left them.
                Master.Applications.Strategy.LoadAddinInputObject(SourceStrategy.Input, r.Quote, r)
                Master.Applications.Strategy.LoadAddinInputObject(TargetStrategy.Input, r.Quote, r)

                If SourceStrategy.Input IsNot Nothing AndAlso TargetStrategy.Input IsNot Nothing Then
                    ' Inputs that provide alternate data binding are set through SetPropertyValue.
                    ' Any other input is cast to SuperSubBaseAbstract and set by property name.
                    If TypeOf SourceStrategy.Input Is IDataFormAlternateDataBindingSource Then
                        Dim pc As PropertyExtensionInput = CType(TargetStrategy.Input, PropertyExtensionInput)
                        Dim pstring As String = pc.Target_Property
                        CType(SourceStrategy.Input, IDataFormAlternateDataBindingSource).SetPropertyValue(pstring, propertyOutput.Data.PropertyExtensionValue)
                    Else
                        CType(SourceStrategy.Input, SuperSubBaseAbstract).SetPropertyByName(CType(TargetStrategy.Input, PropertyExtensionInput).Target_Property, propertyOutput.Data.PropertyExtensionValue)
                    End If
                Else
                    results.Errors.Add("Either the target or source input object is null. Target addin's property can't be set.")
                End If
            End If

            Return New BasicResponse(results.Errors)
        Catch ex As Exception
            Return New BasicResponse(ex)
        End Try
    End Function

    ''' <summary>
    ''' Dispatches on ConditionType to the matching evaluator, then evaluates children when this
    ''' node passes. An IgnoreMe node skips the dispatch with an empty status but can still have its
    ''' children checked. The caller's request e has its ItemGUID overwritten with c's GUID.
    ''' </summary>
    Public Function GetConditionStatusDirect(c As MarketCondition, OrderQuote As Quote, ContextRoute As EnumDataSourceRoute,
                                             e As MarketConditonRequestArgument) As MarketConditionStatus

        Dim status As New MarketConditionStatus
        Try


            If Not c.IgnoreMe Then
                e.ItemGUID = c.ItemGUID
                Select Case c.ConditionType
                    Case MarketCondition.EnumConditionTypes.ScriptStrategyType
                        status = Master.Applications.Strategy.GetConditionResultForTechnical(c, e)
                    Case MarketCondition.EnumConditionTypes.Data_Mining
                        status = Master.Applications.Strategy.GetConditionResultForTechnical(c, e)
                    ' Each enabled child runs in data-output-only mode, and its data, input and
                    ' status are pooled. The add-in strategy then runs once with the pool as
                    ' ChildData. Errors from the children stay in their pooled statuses and are
                    ' not added to this status.
                    Case MarketCondition.EnumConditionTypes.AddinStrategy
                        If c.HasEnabledConditions Then
                            Dim lPoolOfData As New List(Of DataMiningSource)
                            e.RequiresDataOutputOnly = True

                            For Each child In c.Items
                                If child.IsEnabled Then
                                    'Run the Check

                                    Dim cr As New MarketConditonRequestArgument(child.Items, c.Quote, ContextRoute, e.Order, child.ItemGUID)
                                    cr.RequiresDataOutputOnly = True
                                    Dim mRes As MarketConditionStatus = GetConditionStatusDirect(child, c.Quote, ContextRoute, cr)
                                    Dim dm As New DataMiningSource
                                    dm.DataSource = mRes.DataResult
                                    dm.Input = child.Input
                                    dm.ConditionStatus = mRes
                                    lPoolOfData.Add(dm)
                                End If
                            Next

                            If Not status.Errors.Any Then
                                e.ChildData = lPoolOfData
                                e.RequiresDataOutputOnly = False
                                status.Errors.Add(Master.Applications.Strategy.GetConditionResultForTechnical(c, e).Errors)
                            End If
                        Else
                            status.Errors.Add("Data_Mining - No child strategy found")
                        End If

                    ' QuoteAbove compares the condition's own quote, and QuoteBelow compares the
                    ' order's quote. Both are looked up, or registered, through GetQuoteOrAdd and
                    ' must have data ready.
                    Case MarketCondition.EnumConditionTypes.QuoteAbove, MarketCondition.EnumConditionTypes.QuoteBelow
                        Dim mMainQuote As Quote = Nothing
                        Select Case c.ConditionType
                            Case MarketCondition.EnumConditionTypes.QuoteAbove
                                mMainQuote = Master.DataManager.GetQuoteOrAdd(c.Quote)
                            Case MarketCondition.EnumConditionTypes.QuoteBelow
                                mMainQuote = Master.DataManager.GetQuoteOrAdd(OrderQuote)
                        End Select

                        If mMainQuote.IsDataReady Then
                            status.Errors.Add(c.GetConditionStatus(mMainQuote).Errors)
                        Else
                            status.Errors.Add("Quote data is not ready to compare.")
                        End If

                    Case MarketCondition.EnumConditionTypes.TimeNow
                        status.Errors.Add(c.GetConditionStatus(Master.GetCurrentTime(ContextRoute, False)).Errors)
                    Case MarketCondition.EnumConditionTypes.NewsLastFound
                        ' The news source is looked up again by GUID, so a source removed since
                        ' configuration fails the condition instead of using stale data.
                        Dim mNews As NewsSource = CType(Master.Applications.News.GetByGUID(c.News.ItemGUID), NewsSource)
                        If mNews IsNot Nothing Then
                            status.Errors.Add(c.GetConditionStatus(mNews).Errors)
                        Else
                            status.Errors.Add("News source was removed.")
                        End If
                    Case MarketCondition.EnumConditionTypes.RunScript
                        status.Errors.Add(c.GetConditionStatus(c.ScriptCode, Master, e).Errors)
                    Case MarketCondition.EnumConditionTypes.IndicatorTDI,
                         MarketCondition.EnumConditionTypes.IndicatorMACD,
                         MarketCondition.EnumConditionTypes.IndicatorRSI,
                         MarketCondition.EnumConditionTypes.IndicatorStochastic,
                         MarketCondition.EnumConditionTypes.DynamicStrategyTDIBoundries,
                         MarketCondition.EnumConditionTypes.IndicatorDMITrend,
                         MarketCondition.EnumConditionTypes.FXPowerTrend,
                         MarketCondition.EnumConditionTypes.ATRIndicator,
                         MarketCondition.EnumConditionTypes.NumericConditions
                        status = Master.Applications.Strategy.GetConditionResultForTechnical(c, e)

                    Case MarketCondition.EnumConditionTypes.FormulaConditionType
                        status.Errors.Add(Master.Applications.Formulas.GetConditionResult(c, OrderQuote, e).Errors)


                    ' Passes when the share of error-free children reaches Probability, in
                    ' percent. For example, with 4 children and 1 error entry, (4 - 1) / 4 * 100 =
                    ' 75, which fails when Probability is 80. The count is of error entries, not
                    ' failing children, so one child with two errors counts twice.
                    Case MarketCondition.EnumConditionTypes.PercentageOfTotalChildrenToMeet
                        Dim mTotalChildren As Integer = c.RealChildrenCountNoDeep()
                        If mTotalChildren = 0 Then
                            status.Errors.Add(New ErrorsItems("Has no sub strategies to process"))
                        Else

                            Dim rf As New MarketConditionStatus
                            c.Items.
                              Where(
                                   Function(x)
                                       Return x.HasRealConditions AndAlso x.IsEnabled
                                   End Function).
                                ToList.ForEach(
                                Sub(x)
                                    rf.Errors.Add(GetConditionStatusDirect(x, OrderQuote, ContextRoute, e).Errors)
                                End Sub)

                            Dim mratio As Double
                            mratio = (mTotalChildren - rf.Errors.Count) / mTotalChildren
                            mratio = mratio * 100.0
                            If mratio < c.Probability Then
                                status.Errors.Add(New ErrorsItems("Did not meet percentage required"))
                            End If
                        End If

                    ' Only refreshes the strategy link. No error is added, so this type passes.
                    Case MarketCondition.EnumConditionTypes.Set_Order_DataGrid_Values
                        c.UpdateStrategyLinkOnceOnlyIfRequired()

                    ' These types do no work here and pass with an empty status.
                    Case MarketCondition.EnumConditionTypes.Manage_Order_WhileRunning
                    Case MarketCondition.EnumConditionTypes.Change_Order


                End Select
            End If
        Catch ex As Exception
            status.Errors.Add("Exception " & ex.Message)
        End Try


        Try
            ' Children are evaluated only when this node passed and CanCheckChildren allows it.
            ' Their combined status then replaces status, including its DataResult.
            If Not status.Errors.Any() AndAlso c.HasEnabledConditions AndAlso c.CanCheckChildren(status) Then
                status = GetConditionStatus(
                                    New MarketConditonRequestArgument(
                                                 c.Items, e.Quote, e.ContextRoute, e.Order, c.ItemGUID))

            End If
        Catch ex As Exception
            ' A failure while checking children is added to whatever status is current at that
            ' point.
            status.Errors.Add("Exception Child" & ex.Message)

        End Try
        Return status
    End Function

    ''' <summary>
    ''' Writes an element for this application that holds ConditionRoot's saved tree. The element is
    ''' stored under Conditions_V2, and LoadConditions reads the tree back as that element's first
    ''' child.
    ''' </summary>
    Private Sub SaveConditions()
        Dim doc As New XDocument
        Dim Root As XElement = SuperSubBaseAbstract.CreateNewXElement(Me)
        Root.Add(ConditionRoot.Save)

        doc.Add(Root)
        Master.Applications.IO.SaveStore(IOApplication.EnumDataStore.Conditions_V2, doc)
    End Sub

    ''' <summary>
    ''' Marks the global group and its direct children as global. Deeper descendants are not
    ''' changed.
    ''' </summary>
    Friend Sub SyncGlobalConditions()
        GetGlobalConditon.IsGlobal = True
        GetGlobalConditon.Items.ToList().ForEach(
            Sub(c As MarketCondition)
                c.IsGlobal = True
            End Sub)
    End Sub

    ''' <summary>
    ''' A missing store falls back to the two default groups. Otherwise the stored tree is loaded
    ''' into ConditionRoot. Global flags are synced in both cases.
    ''' </summary>
    Private Sub LoadConditions()
        Dim doc As XDocument = Master.Applications.IO.LoadStoreAsXML(IOApplication.EnumDataStore.Conditions_V2)
        If doc Is Nothing Then
            InitConditions()

        Else
            ' Expects the layout written by SaveConditions: the condition tree is the first child
            ' of the document root.
            ConditionRoot.Load(doc.Root.Elements.First)
        End If

        SyncGlobalConditions()

    End Sub

    Friend Sub ShowSettings()
        Master.Applications.UI.TogglePanel(UIApplication.EnumUIPanels.ConfigurationSettings)
    End Sub

    ''' <summary>
    ''' Saves before notifying, so OnSaveChanges handlers see the state already stored.
    ''' </summary>
    Friend Sub SaveChanges()
        SaveConditions()
        NotifySaveChanges()
    End Sub


    Friend Sub NotifyConditionChanging(c As MarketCondition)
        RaiseEvent OnConditionChanging(Me, c)
    End Sub
    Friend Sub NotifySaveChanges()
        RaiseEvent OnSaveChanges(Me)
    End Sub

    ''' <summary>
    ''' Conditions are loaded before OnStart is raised.
    ''' </summary>
    Public Overrides Sub Start()
        LoadConditions()
        RaiseEvent OnStart()
    End Sub

#Region "Save Sub"

    Private Sub SaveOrderData()
        SaveConditions()

    End Sub


#End Region

#Region "Static Functions Public"


    ''' <summary>
    ''' Combines the (operator, valid) pairs. An empty list passes. Any true Not pair fails, and
    ''' otherwise any true Or pair passes. Without And pairs the result fails, and with them all And
    ''' pairs must be true. For example, [(Or,false),(And,true)] passes, [(Or,false)] fails with the
    ''' OR message, and [(And,true),(And,false)] fails with the AND message.
    ''' </summary>
    Private Sub ProcessOperatorResult(Operators As List(Of KeyValuePair(Of CommonShared.EnumBooleanOperatorTypes, Boolean)),
                                      StatusResult As MarketConditionStatus)
        If Operators Is Nothing OrElse Not Operators.Any Then
            Exit Sub
        End If

        Dim mBuckets As List(Of Boolean)

        mBuckets = Operators.Where(Function(f) MarketCondition.IsNotType(f.Key)).Select(Function(f) f.Value).ToList
        If mBuckets.Any(Function(f) f = True) Then
            StatusResult.Errors.Add("Error logic : ProcessOperatorResult : Not Condition")
            Exit Sub
        End If


        Dim mOrBuckets As List(Of Boolean) = Operators.Where(Function(f) MarketCondition.IsORType(f.Key)).Select(Function(f) f.Value).ToList
        Dim mAndBuckets As List(Of Boolean) = Operators.Where(Function(f) MarketCondition.IsAndType(f.Key)).Select(Function(f) f.Value).ToList

        ' A true Or overrides failing And pairs, so a single valid Or item is enough.
        If mOrBuckets.Any(Function(f) f = True) Then
            Exit Sub
        End If

        If Not mAndBuckets.Any Then
            StatusResult.Errors.Add("Error logic : ProcessOperatorResult : OR Condition")
            Exit Sub
        End If

        If mAndBuckets.All(Function(f) f = True) Then
            Exit Sub
        End If

        StatusResult.Errors.Add("Error logic : ProcessOperatorResult : AND Condition")
    End Sub


#End Region

#Region "Public Static functions"

    ''' <summary>
    ''' Evaluates only the first item of the request. When Items is empty that node is Nothing, and
    ''' the status comes back with exception errors instead of passing.
    ''' </summary>
    Friend Function GetConditionStatusDirect(p As MarketConditonRequestArgument) As MarketConditionStatus
        Return GetConditionStatusDirect(p.Items.ElementAtOrDefault(0), p.Quote, p.ContextRoute, p)
    End Function

#End Region

End Class
End Namespace
