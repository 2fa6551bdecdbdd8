Namespace Abstracts

    ''' <summary>
    ''' A node of a condition tree (order conditions, alerts, robots, strategies): either a group
    ''' of child conditions joined by their Boolean operators, or one test run by an add-in (Addin
    ''' with its Input) or by code. Children run in Priority order; And, Or and Not results decide
    ''' the group.
    ''' </summary>
    <Serializable()> Public Class MarketCondition
        Inherits BaseAbstract

        Public Enum EnumConditionTypes
            PropertyExtension
            All_Children
            At_Least_One_Child
            Signal
            Folder
            StrategyLink
            SignalStrategyCombination
            SignalPatternCombination
            Data_Mining
            ScriptStrategyType
            AddinStrategy
            QuoteAbove
            QuoteBelow
            TimeNow
            NewsLastFound
            RunScript
            IndicatorTDI
            IndicatorMACD
            IndicatorRSI
            IndicatorStochastic
            DynamicStrategyTDIBoundries
            IndicatorDMITrend
            FXPowerTrend
            ATRIndicator
            NumericConditions
            FormulaConditionType
            PercentageOfTotalChildrenToMeet
            Set_Order_DataGrid_Values
            Manage_Order_WhileRunning
            Change_Order
        End Enum

        Public Enum EnumGroupType
            None
            [AND]
            [OR]
            Group_Any
            Group_All
            Condition
            A_PriceConditions
            B_PriceConditions
            C_CancelConditions
            And_ = [AND]
            Or_ = [OR]
        End Enum

        Public Enum EnumConditionGroup
            Combined
            CustomActionsGroup
            GlobalActionsGroup
            UserStrategyGroup
        End Enum

        Public Enum EnumActionTypes
            ShowAlert
            [Or]
            OR_ = [Or]
        End Enum

        Public Enum EnumCodeType
            None
            CSharp
            VisualBasic
            Formula
        End Enum

        Public Enum EnumGlobalTypesApply
            NotSet
            CheckWhenEnterIdea
            CheckWhenDoneWithIdea
        End Enum

        ''' <summary>What a node's passing does to its group: Parent_Disable_Sibling disables its siblings and decides the group alone.</summary>
        Public Enum EnumValidationBehavior
            None
            Parent_Disable_Sibling
        End Enum

        Public Property Title As String
        Public Property IsEnabled As Boolean = True
        Public Property ConditionType As EnumConditionTypes
        Public Property GroupType As EnumGroupType
        Public Property ConditionGroup As EnumConditionGroup
        Public Property ActionType As EnumActionTypes
        Public Property BooleanOperator As CommonShared.EnumBooleanOperatorTypes
        Public Property GlobalType As EnumGlobalTypesApply
        Public Property IsGlobal As Boolean
        Public Property Priority As Integer
        Public Property Code As String
        Public Property CodeType As EnumCodeType
        Public Property StrategyID As String
        Public Property StrategyLinkLocation As String
        ''' <summary>Whether a strategy link is published when its editor closes.</summary>
        Public Property StrategyLinkPublishOnExit As Boolean
        ''' <summary>The last write time (UTC) of the strategy link's file when its children were last taken from it.</summary>
        Public Property StrategyLinkModified As DateTime
        Public Property ConditionValidateBehavior As EnumValidationBehavior
        Public Property LastProcessed As DateTime
        Public Property ContextRoute As Addin.AddInDataApplication.EnumDataSourceRoute
        Public Property Quote As Quote

        Public Property Items As New ObjectModel.ObservableCollection(Of MarketCondition)
        ''' <summary>The share (in percent) of the enabled children that must hold (PercentageOfTotalChildrenToMeet).</summary>
        Public Property Probability As Double
        ''' <summary>The node skips its own check; its children can still run.</summary>
        Public Property IgnoreMe As Boolean
        ''' <summary>The root node the program builds for a form's conditions.</summary>
        Public Property IsRootSystemType As Boolean
        Public Property News As NewsSource
        Public Property Formula As New MarketConditionFormula

        ''' <summary>The script a RunScript node runs (its Code).</summary>
        Public ReadOnly Property ScriptCode As String
            Get
                Return Code
            End Get
        End Property

        ''' <summary>Which quote price a QuoteAbove/QuoteBelow condition compares with Value1.</summary>
        Public Property conditionFollowPrice As OrderBase.EnumConditionFollowPrice = OrderBase.EnumConditionFollowPrice.Last

        ''' <summary>The condition's values as entered (a price, a time ...).</summary>
        Public Property Value1 As String
        Public Property Value2 As String
        ''' <summary>How a number (a formula's result, a news source's rank) is compared with Value1 (and Value2).</summary>
        Public Property [Operator] As CommonShared.EnumOperatorTypes

        <NonSerialized()> Private _Parent As MarketCondition
        ''' <summary>The node that holds this one (set by Add and Load), or Nothing for a root.</summary>
        Public ReadOnly Property Parent As MarketCondition
            Get
                Return _Parent
            End Get
        End Property

        Public ReadOnly Property ParentConditionType As EnumConditionTypes
            Get
                Return If(_Parent Is Nothing, Nothing, _Parent.ConditionType)
            End Get
        End Property
        Public Property Addin As Addin.AddinClassInfo
        Public Property Input As Addin.InputBase
        <NonSerialized()> Private _AddinSolution As Object
        Public Property AddinSolution As Object
            Get
                Return _AddinSolution
            End Get
            Set(value As Object)
                _AddinSolution = value
            End Set
        End Property

        Public Sub New()
        End Sub

        Public Sub New(e As XElement)
            Load(e)
        End Sub

        ''' <summary>
        ''' The type a condition that runs an add-in of kind t takes, as the condition engine runs it:
        ''' a data miner runs over its children's results (AddinStrategy), a property extension sets a
        ''' property of its parent's input (Data_Mining), and any other add-in (technicals, signals,
        ''' quote signals, utilities) is a test of its own (ScriptStrategyType).
        ''' </summary>
        Public Shared Function GetConditionType(t As Addin.AddinClassInfo.EnumAddinType) As EnumConditionTypes
            Select Case t
                Case Global.garleDor.Addin.AddinClassInfo.EnumAddinType.DataMiner : Return EnumConditionTypes.AddinStrategy
                Case Global.garleDor.Addin.AddinClassInfo.EnumAddinType.PropertyExtension : Return EnumConditionTypes.Data_Mining
                Case Else : Return EnumConditionTypes.ScriptStrategyType
            End Select
        End Function

        ''' <summary>The file type a saved condition is written as.</summary>
        Public Function GetSaveDialogFilter() As List(Of DialogFilter)
            Return New List(Of DialogFilter) From {New DialogFilter("*.ids_MarketCondition", "garleDor Market Condition")}
        End Function

        ''' <summary>Saves the node with its add-in, its input and its children.</summary>
        Public Overrides Function Save() As XElement
            Dim x = MyBase.Save()
            If Addin IsNot Nothing Then SaveToByKey(x, "Addin", Addin.Save)
            If Formula IsNot Nothing AndAlso Not String.IsNullOrEmpty(Formula.Formula) Then SaveToByKey(x, "Formula", Formula.Save)
            If Input IsNot Nothing Then
                Dim i = Input.Save
                i.SetAttributeValue("MappedAssemblyReferenceDLL", Input.MappedAssemblyReferenceDLL)
                i.SetAttributeValue("MappedAssemblyReferenceTypeName", Input.MappedAssemblyReferenceTypeName)
                SaveToByKey(x, "Input", i)
            End If
            x.Add(SaveItems("Items", Items))
            Return x
        End Function

        Public Overrides Sub Load(e As XElement)
            MyBase.Load(e)
            Dim a = GetLoadByKey(e, "Addin")
            If a IsNot Nothing Then
                Addin = New Addin.AddinClassInfo
                Addin.Load(a)
            End If
            Dim f = GetLoadByKey(e, "Formula")
            If f IsNot Nothing Then
                Formula = New MarketConditionFormula
                Formula.Load(f)
            End If
            If e.Element("Input") IsNot Nothing Then Input = TryCast(CreateObjectInstanceFromMappedAssemblyReference("Input", e), Addin.InputBase)
            Items = New ObjectModel.ObservableCollection(Of MarketCondition)
            If e.Element("Items") IsNot Nothing Then
                For Each i In e.Element("Items").Elements
                    Add(New MarketCondition(i))
                Next
            End If
        End Sub

        Public Sub Add(c As MarketCondition)
            c._Parent = Me
            Items.Add(c)
        End Sub

        Public Sub Clear()
            Items.Clear()
        End Sub

        ''' <summary>A root the program builds for a form (IsRootSystemType) is never removed.</summary>
        Public Function CanDelete() As Boolean
            Return Not IsRootSystemType
        End Function

        Public Overrides Function IsValid() As Boolean
            Return IsValid(True)
        End Function

        ''' <summary>
        ''' Whether the node (with Deep, its enabled children too) can be run: an add-in condition
        ''' needs its add-in and input, a price or time condition its value, a script its code, and a
        ''' strategy link no link back to a file above it. The problems found are in Errors.
        ''' </summary>
        Public Overloads Function IsValid(Deep As Boolean) As Boolean
            Errors.Clear()
            Select Case ConditionType
                Case EnumConditionTypes.ScriptStrategyType, EnumConditionTypes.Data_Mining, EnumConditionTypes.AddinStrategy,
                     EnumConditionTypes.IndicatorTDI, EnumConditionTypes.IndicatorMACD, EnumConditionTypes.IndicatorRSI, EnumConditionTypes.IndicatorStochastic,
                     EnumConditionTypes.DynamicStrategyTDIBoundries, EnumConditionTypes.IndicatorDMITrend, EnumConditionTypes.FXPowerTrend,
                     EnumConditionTypes.ATRIndicator, EnumConditionTypes.NumericConditions
                    If Addin Is Nothing Then
                        Errors.Add(String.Format("{0}: there is no addin associated with condition.", Title))
                    ElseIf Input Is Nothing Then
                        Errors.Add(String.Format("{0}: the addin has no input.", Title))
                    End If
                Case EnumConditionTypes.QuoteAbove, EnumConditionTypes.QuoteBelow, EnumConditionTypes.TimeNow
                    If String.IsNullOrWhiteSpace(Value1) Then Errors.Add(String.Format("{0}: no value to compare.", Title))
                Case EnumConditionTypes.RunScript
                    If String.IsNullOrWhiteSpace(Code) Then Errors.Add(String.Format("{0}: no script to run.", Title))
                Case EnumConditionTypes.StrategyLink
                    If HasReciprocalLinks() Then Errors.Add(String.Format("{0}: a child links to the file of a strategy link above it.", Title))
            End Select
            If Deep Then
                For Each c In Items.Where(Function(i) i.IsEnabled)
                    If Not c.IsValid(True) Then Errors.Add(c.Errors)
                Next
            End If
            Return Not Errors.HasErrors
        End Function

        Public Function HasConditions() As Boolean
            Return Items IsNot Nothing AndAlso Items.Count > 0
        End Function

        Public Function HasEnabledConditions() As Boolean
            Return Items IsNot Nothing AndAlso Items.Any(Function(c) c.IsEnabled)
        End Function

        ''' <summary>The node of this tree (this one included) whose add-in input runs for the strategy StrategyID, or Nothing.</summary>
        Public Function FindAddin(StrategyID As String) As MarketCondition
            If Input IsNot Nothing AndAlso CommonShared.StringEquals(ItemGUID, StrategyID) Then Return Me
            For Each c In Items
                Dim f = c.FindAddin(StrategyID)
                If f IsNot Nothing Then Return f
            Next
            Return Nothing
        End Function

        Public Function FindAddinInput(StrategyID As String) As Addin.InputBase
            Dim f = FindAddin(StrategyID)
            Return If(f Is Nothing, Nothing, f.Input)
        End Function

        ''' <summary>The module of Items (a top node of an order's conditions) that holds the add-in of e's strategy.</summary>
        Public Function FindModule(e As Addin.InputBase, Items As List(Of MarketCondition)) As MarketCondition
            If e Is Nothing OrElse Items Is Nothing Then Return Nothing
            Return Items.FirstOrDefault(Function(m) m IsNot Nothing AndAlso m.FindAddin(e.StrategyID) IsNot Nothing)
        End Function

        ''' <summary>The enabled direct children that test something.</summary>
        Public Function RealChildrenCountNoDeep() As Integer
            Return Items.Where(Function(c) c.IsEnabled AndAlso c.HasRealConditions).Count
        End Function

        ''' <summary>The nodes below this one (at any depth) that test something themselves (an add-in or code).</summary>
        Public Function RealCount() As Integer
            Return Items.Sum(Function(c) If(c.Input IsNot Nothing OrElse Not String.IsNullOrWhiteSpace(c.Code), 1, 0) + c.RealCount)
        End Function

        ''' <summary>
        ''' Whether the children are evaluated after this node passed: not for the types that
        ''' evaluate their children themselves (AddinStrategy, PercentageOfTotalChildrenToMeet),
        ''' nor when the result is to be ignored.
        ''' </summary>
        Public Function CanCheckChildren(e As MarketConditionStatus) As Boolean
            If e IsNot Nothing AndAlso e.IgnoreProcessing Then Return False
            Return ConditionType <> EnumConditionTypes.AddinStrategy AndAlso ConditionType <> EnumConditionTypes.PercentageOfTotalChildrenToMeet
        End Function

        ''' <summary>
        ''' A price condition on the quote q: QuoteAbove holds once the followed price (ask, bid,
        ''' mid or last) reaches Value1 or more, QuoteBelow once it reaches Value1 or less; else the
        ''' status carries the reason.
        ''' </summary>
        Public Function GetConditionStatus(q As Quote) As MarketConditionStatus
            Dim r As New MarketConditionStatus
            Dim target As Decimal
            If q Is Nothing OrElse Not Decimal.TryParse(Value1, target) Then
                r.AddError("No quote or price to compare.")
                Return r
            End If
            Dim price As Decimal
            Select Case conditionFollowPrice
                Case OrderBase.EnumConditionFollowPrice.Ask : price = q.ask
                Case OrderBase.EnumConditionFollowPrice.Bid : price = q.bid
                Case OrderBase.EnumConditionFollowPrice.Mid : price = q.mid
                Case Else : price = q.lastTrade
            End Select
            Dim holds As Boolean
            Select Case ConditionType
                Case EnumConditionTypes.QuoteAbove : holds = price >= target
                Case EnumConditionTypes.QuoteBelow : holds = price <= target
                Case Else
                    r.AddError(ConditionType.ToString & " is not a price condition.")
                    Return r
            End Select
            If Not holds Then r.AddError(String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} has not reached {2}.", conditionFollowPrice, price, target))
            Return r
        End Function

        ''' <summary>A TimeNow condition at the time d: it holds from the time of day in Value1 (until the one in Value2, when given).</summary>
        Public Function GetConditionStatus(d As DateTime) As MarketConditionStatus
            Dim r As New MarketConditionStatus
            Dim t1, t2 As DateTime
            If Not DateTime.TryParse(Value1, t1) Then
                r.AddError("No time to compare.")
                Return r
            End If
            If Not (d.TimeOfDay >= t1.TimeOfDay AndAlso (Not DateTime.TryParse(Value2, t2) OrElse d.TimeOfDay <= t2.TimeOfDay)) Then r.AddError(String.Format("{0:T} is outside the condition's time.", d))
            Return r
        End Function

        ''' <summary>A NewsLastFound condition: the rank the news source n was last found with, compared by Operator with Value1 (and Value2).</summary>
        Public Function GetConditionStatus(n As NewsSource) As MarketConditionStatus
            Dim r As New MarketConditionStatus
            If Not CompareNumbers(n.Rank) Then r.AddError(String.Format(Globalization.CultureInfo.InvariantCulture, "The rank {0} of {1} does not meet the condition.", n.Rank, n.Title))
            Return r
        End Function

        ''' <summary>
        ''' A RunScript condition: the script (in the language of CodeType) is run by the program's
        ''' scripting application (Master.Applications.Scripting) for the request e; it holds when
        ''' the run has no errors and the script answers True.
        ''' </summary>
        Public Function GetConditionStatus(Script As String, Master As Object, e As MarketConditonRequestArgument) As MarketConditionStatus
            Dim r As New MarketConditionStatus
            Dim s As New Scripting.ScriptBase With {.Code = Script}
            Select Case CodeType
                Case EnumCodeType.CSharp : s.CodeType = Scripting.ScriptBase.EnumScriptingCodeType.CSharp
                Case EnumCodeType.VisualBasic : s.CodeType = Scripting.ScriptBase.EnumScriptingCodeType.VisualBasic
            End Select
            Dim done As Scripting.ScriptBase = Master.Applications.Scripting.GetConditionResult(s, e)
            r.DataResult = done.ReturnValue
            If done.Errors.HasErrors Then
                r.Errors.Add(done.Errors)
            ElseIf Not (TypeOf done.ReturnValue Is Boolean AndAlso CBool(done.ReturnValue)) Then
                r.AddError("The script did not answer True.")
            End If
            Return r
        End Function

        ''' <summary>Whether the number v meets the condition: v compared by Operator with Value1 (and Value2, for a range); False when Value1 is no number.</summary>
        Public Function CompareNumbers(v As Decimal) As Boolean
            Dim v1, v2 As Decimal
            If Not Decimal.TryParse(Value1, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, v1) Then Return False
            If CommonShared.RequiresSecondValue([Operator]) AndAlso Not Decimal.TryParse(Value2, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, v2) Then Return False
            Return CommonShared.CompareValues(v, [Operator], v1, v2)
        End Function

        ''' <summary>
        ''' After this node passed (m valid) under Parent_Disable_Sibling: its siblings are disabled
        ''' and the results gathered before its own (the last one) are dropped, so it decides the
        ''' group alone.
        ''' </summary>
        Public Sub ApplyDisableSiblingBehaviorRule(Siblings As ObjectModel.ObservableCollection(Of MarketCondition), m As MarketConditionStatus, Results As List(Of KeyValuePair(Of CommonShared.EnumBooleanOperatorTypes, Boolean)))
            If m Is Nothing OrElse Not m.Valid Then Return
            For Each c In Siblings
                If c IsNot Me Then c.IsEnabled = False
            Next
            If Results.Count > 1 Then Results.RemoveRange(0, Results.Count - 1)
        End Sub

        ''' <summary>Records the current write time of the strategy link's file (once its children were taken from it).</summary>
        Public Sub UpdateStrategyLinkModifed()
            If Not String.IsNullOrEmpty(StrategyLinkLocation) AndAlso IO.File.Exists(StrategyLinkLocation) Then StrategyLinkModified = IO.File.GetLastWriteTimeUtc(StrategyLinkLocation)
        End Sub

        ''' <summary>Takes again, from their files, the children of every strategy link of this tree.</summary>
        Public Sub UpdateStrategyLinks()
            UpdateStrategyLinks(False)
        End Sub

        ''' <summary>Takes again the children of the strategy links of this tree whose file was written since they were last taken.</summary>
        Public Sub UpdateStrategyLinkOnceOnlyIfRequired()
            UpdateStrategyLinks(True)
        End Sub

        Private Sub UpdateStrategyLinks(OnlyIfModified As Boolean)
            If ConditionType = EnumConditionTypes.StrategyLink AndAlso Not String.IsNullOrEmpty(StrategyLinkLocation) AndAlso IO.File.Exists(StrategyLinkLocation) Then
                If Not OnlyIfModified OrElse IO.File.GetLastWriteTimeUtc(StrategyLinkLocation) <> StrategyLinkModified Then
                    Dim f As New MarketCondition(XElement.Load(StrategyLinkLocation))
                    Clear()
                    For Each c In f.Items.ToList
                        Add(c)
                    Next
                    UpdateStrategyLinkModifed()
                End If
            End If
            For Each c In Items.ToList
                c.UpdateStrategyLinks(OnlyIfModified)
            Next
        End Sub

        ''' <summary>Writes the strategy link, as its export does, over its file (StrategyLinkLocation); False when it can't be written.</summary>
        Public Function PublishStrategyLink() As Boolean
            If String.IsNullOrEmpty(StrategyLinkLocation) Then Return False
            Try
                IO.File.WriteAllText(StrategyLinkLocation, Save().ToString)
                Return True
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                Return False
            End Try
        End Function

        ''' <summary>Whether a strategy link below this node points at the file of this node or of a link above it.</summary>
        Public Function HasReciprocalLinks() As Boolean
            Return HasReciprocalLinks(New List(Of String))
        End Function

        Private Function HasReciprocalLinks(paths As List(Of String)) As Boolean
            If ConditionType = EnumConditionTypes.StrategyLink AndAlso Not String.IsNullOrEmpty(StrategyLinkLocation) Then
                If paths.Any(Function(p) String.Equals(p, StrategyLinkLocation, StringComparison.OrdinalIgnoreCase)) Then Return True
                paths = New List(Of String)(paths)
                paths.Add(StrategyLinkLocation)
            End If
            Return Items.Any(Function(c) c IsNot Nothing AndAlso c.HasReciprocalLinks(paths))
        End Function

        Public Sub StampLastProcessed()
            LastProcessed = Now
        End Sub

        ''' <summary>Whether this node tests something: an add-in, code, a quote price or time, a formula, a news source, or an enabled child that does.</summary>
        Public Function HasRealConditions() As Boolean
            If Input IsNot Nothing OrElse Not String.IsNullOrWhiteSpace(Code) Then Return True
            If (ConditionType = EnumConditionTypes.QuoteAbove OrElse ConditionType = EnumConditionTypes.QuoteBelow OrElse ConditionType = EnumConditionTypes.TimeNow) AndAlso Not String.IsNullOrEmpty(Value1) Then Return True
            If ConditionType = EnumConditionTypes.FormulaConditionType AndAlso Formula IsNot Nothing AndAlso Not String.IsNullOrEmpty(Formula.Formula) Then Return True
            If ConditionType = EnumConditionTypes.NewsLastFound AndAlso News IsNot Nothing Then Return True
            Return Items IsNot Nothing AndAlso Items.Any(Function(c) c.IsEnabled AndAlso c.HasRealConditions)
        End Function

        ''' <summary>The first node of the tree (this one included) with the given title.</summary>
        Public Function FindModuleByName(Name As String) As MarketCondition
            If CommonShared.StringEquals(Title, Name) Then Return Me
            For Each c In Items
                Dim f = c.FindModuleByName(Name)
                If f IsNot Nothing Then Return f
            Next
            Return Nothing
        End Function

        ''' <summary>The module of this tree with the given title, for the order o whose condition list (Items) holds the tree.</summary>
        Public Function FindModuleByName(o As Order, Items As List(Of MarketCondition), Name As String) As MarketCondition
            Return FindModuleByName(Name)
        End Function

        Public Shared Function IsAndType(e As CommonShared.EnumBooleanOperatorTypes) As Boolean
            Return e = CommonShared.EnumBooleanOperatorTypes.And
        End Function

        Public Shared Function IsORType(e As CommonShared.EnumBooleanOperatorTypes) As Boolean
            Return e = CommonShared.EnumBooleanOperatorTypes.Or
        End Function

        Public Shared Function IsNotType(e As CommonShared.EnumBooleanOperatorTypes) As Boolean
            Return e = CommonShared.EnumBooleanOperatorTypes.Not
        End Function

        ''' <summary>
        ''' Whether a child joined by e still has to run, given the results of its earlier
        ''' siblings: an Or child is skipped once an Or result is true, an And child once an And
        ''' result is false; a Not child always runs.
        ''' </summary>
        Public Shared Function CanProcessType(e As CommonShared.EnumBooleanOperatorTypes, Results As IEnumerable(Of KeyValuePair(Of CommonShared.EnumBooleanOperatorTypes, Boolean))) As Boolean
            If Results Is Nothing Then Return True
            If IsORType(e) Then Return Not Results.Any(Function(r) IsORType(r.Key) AndAlso r.Value)
            If IsAndType(e) Then Return Not Results.Any(Function(r) IsAndType(r.Key) AndAlso Not r.Value)
            Return True
        End Function

    End Class

End Namespace
