' Defines the settings and the chart signal that watch the combined profit or loss of every
' position opened under one root order, and emit a signal when that total crosses configured
' levels. The input class sets defaults, hides inherited settings this signal does not use, and
' tells the data form which trigger and trail fields to show. GetData validates the input and
' collects the distinct symbol and side pairs from the root order's history. It then sums the
' gains of the matching account positions and either compares the total once (Stop) or arms a
' trailing watch whose state is kept in the session between calls (Trail).
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Attributes
Imports garleDor.Interfaces
Imports garleDor.Rules

<Serializable()>
Public NotInheritable Class HPMultLegProfitManagerInput
    Inherits LocalSignalInputBase
    Implements IGenerateDataFormDisplayRules

    ''' <summary>
    ''' Defaults start in Stop mode, so the form begins with the trail fields hidden.
    ''' Trigger_Range_2 only matters for operators that need a second bound.
    ''' </summary>
    Sub New()
        Signals = SignalOutputItem.EnumSignalMinimalTypes.Entry_Order_Signal
        Use_Unrealized_Gain = True
        Minimum_Orders_Must_Exist = 2
        Unit = 0
        Trigger_Action = EnumOrderLegTriggerAction.Stop
        Trigger_When = CommonShared.EnumOperatorTypes.GreaterEqualTolerance
        Trigger_Range_1 = 0.55
        Trigger_Range_2 = -0.25
        Trail_Amount = 0.0
        Trail_Condition = EnumTrailWatchType.Positive_And_Negative_Profit
    End Sub

#Region "Overrides"

    ''' <summary>
    ''' These base members are overridden only to attach HideFormMember, so they never appear on
    ''' this signal's form.
    ''' </summary>
    <HideFormMember()>
    Public Overrides Property Symbol As String
    <HideFormMember()>
    Public Overrides Property Time_Span As garleDor.Data.HistQuoteDataBaseRequest.EnumBarTimeSpan
    <HideFormMember()>
    Public Overrides Property Invert_Signals As Boolean
    <HideFormMember()>
    Public Overrides Property Include As SignalOutputItem.BuySellInclusionFilter
    <HideFormMember()>
    Public Overrides Property Normalize_Signal As Boolean
    <HideFormMember()>
    Public Overrides Property Interval As garleDor.Data.HistQuoteDataBaseRequest.EnumBarInterval

#End Region

    <Display(Description:="Specifies which signal to emit once conditions are true.")>
    Public Property Signals As SignalOutputItem.EnumSignalMinimalTypes

    <FormSeparator("Details")>
    <Display(Description:="Specifies if the trail is based on the true gains if position was exited immediately. Suggested setting is 'True/On'.")>
    Public Property Use_Unrealized_Gain As Boolean

    <Display(Description:="Specifies the minimum orders that are expected to be open prior to any actions taken. This feature ensures all intended orders are ready to be acted upon.")>
    Public Property Minimum_Orders_Must_Exist As Integer

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return String.Format(" Signals {0}  when{1} {3} trials by {2}", Signals.ToString, If(Use_Unrealized_Gain, " unrealized", " "), Trail_Amount, Unit).Trim
        End Get
    End Property

    Public Enum EnumOrderLegTriggerAction
        <Display(Description:="Specifies trailing orders when conditions are true.")>
        Trail
        <Display(Description:="Specifies orders to stop trailing i.e. exit positions when conditions are true.")>
        [Stop]
    End Enum

    Public Enum EnumTrailWatchType
        <Display(Description:="Watch profits and losses.")>
        Positive_And_Negative_Profit
        <Display(Description:="Only watch profits.")>
        Positive_Profit_Only
        <Display(Description:="Only watch losses.")>
        Negative_Profit_Only
    End Enum

    <FormSeparator("Trigger")>
    <Display(Description:="Specifies unit used.")>
    Public Property Unit As Enums.EnumAmountUnit

    <Display(Description:="Specifies trail unit.")>
    <FormDisplayTrigger>
    Public Property Trigger_Action As EnumOrderLegTriggerAction

    <FormDisplayTrigger>
    Public Property Trigger_When As CommonShared.EnumOperatorTypes
    <Display(Description:="Defines the primary/upper price level that defines when to trigger action i.e. Stop or Trail.")>
    Public Property Trigger_Range_1 As Decimal
    <Display(Description:="Defines the secondary/lower price level that defines when to trigger action i.e. Stop or Trail..")>
    Public Property Trigger_Range_2 As Decimal

    <FormSeparator("Trail")>
    <Display(Description:="Specifies the amount to trail.")>
    Public Property Trail_Amount As Decimal
    <Display(Description:="Specifies when to trail based on current profit condition.")>
    Public Property Trail_Condition As EnumTrailWatchType

    ''' <summary>
    ''' Clears the error list before base validation, so messages from an earlier call do not pile
    ''' up into the next result.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        Errors.Clear()
        Return MyBase.IsValid()
    End Function

    ''' <summary>
    ''' Always reports the request as safe. No input value is checked here.
    ''' </summary>
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Called per changed trigger property. It returns which dependent properties the form should
    ''' show or hide. Property names with no case here yield an empty rule.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim r As New DataFormDisplayRule
        Dim tmp As New List(Of String)
        Dim tmp2 As New List(Of String)
        Select Case PropertyName
            ' Trail_Amount and Trail_Condition are only read by the Trail branch of GetData, so
            ' they are shown for Trail and hidden for Stop.
            Case NameOf(Trigger_Action)
                tmp2.AddRange({NameOf(Trail_Amount), NameOf(Trail_Condition)})
                Select Case Trigger_Action
                    Case EnumOrderLegTriggerAction.Trail
                        r.ShowProperties.AddRange(tmp2)
                    Case EnumOrderLegTriggerAction.Stop
                        r.HideProperties.AddRange(tmp2)
                End Select
            Case NameOf(Trigger_When)
                ' Trigger_Range_2 is visible only when the chosen operator takes a second value,
                ' such as a range comparison.
                If CommonShared.RequiresSecondValue(Trigger_When) Then
                    r.ShowProperties.Add(NameOf(Trigger_Range_2))
                Else
                    r.HideProperties.Add(NameOf(Trigger_Range_2))
                End If
        End Select
        Return r
    End Function

End Class
<Serializable()>
Public NotInheritable Class HPMultLegProfitManager
    Inherits LocalSignalBase
    ''' <summary>
    ''' Builds a fresh info object on every read. It lists three license entries, each with its own
    ''' scope, duration and minimum account type.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Dim i As New AddinClassInfo With {.Title = "[i] Hedge Pro : Multi-Leg Profit Manager",
                        .Description = "Manages the profit/loss of multiple order legs simultaneously."}
            i.UniqueGUID = "B214CAD2-277C-4037-B98B-8C501DE7F3C3"
            i.AddinType = AddinClassInfo.EnumAddinType.ChartSignal
            i.QuickInfoURL = "http://www.addinhelp.example/DataWarehouse/Help/Manual/Signals/20_Hedge_Pro_Multi_Leg_Profit_Manager.htm"
            i.Released = New Date(2015, 3, 3)
            i.ChartType = AddinClassInfo.EnumChartType.OSC
            i.Licenses.Add(New License.garleDorLicense)
            With i.Licenses.Last
                .LicenseScopeRange = License.garleDorLicense.EnumLicenseScopeRange.OneMonth
                .LicenseScope = License.garleDorLicense.EnumLicenseScope.Live_Trading
                .LicenseMinimumAccountType = License.garleDorLicense.EnumLicenseAccountType.Broker_Replicator_Monthly
            End With
            i.Licenses.Add(New License.garleDorLicense)
            With i.Licenses.Last
                .LicenseScopeRange = License.garleDorLicense.EnumLicenseScopeRange.ThreeMonth
                .LicenseScope = License.garleDorLicense.EnumLicenseScope.User_Defined_Alert
                .LicenseMinimumAccountType = License.garleDorLicense.EnumLicenseAccountType.Broker_Replicator_Quarterly
            End With
            i.Licenses.Add(New License.garleDorLicense)
            With i.Licenses.Last
                .LicenseScopeRange = License.garleDorLicense.EnumLicenseScopeRange.ThreeMonth
                .LicenseScope = License.garleDorLicense.EnumLicenseScope.Strategy_Plot
                .LicenseMinimumAccountType = License.garleDorLicense.EnumLicenseAccountType.FXStrategyVault_Quarterly
                .MemberShipDatePivot = New DateTime(2015, 3, 3)
            End With
            Return i
        End Get
    End Property

    ''' <summary>
    ''' Returns a SignalOutput that holds either error messages or, when the trigger fires, a single
    ''' signal item. It never throws for bad input.
    ''' </summary>
    Public Function GetData(e As HPMultLegProfitManagerInput) As SignalOutput

        Dim rO As New SignalOutput()
        ' Copies the input's validation errors. If there are none, it adds a generic message so an
        ' invalid input never returns an empty, error-free result.
        If Not e.IsValid Then
            rO.Errors.Clear()
            rO.Errors.Add(e.Errors)
            If Not rO.Errors.HasErrors Then rO.Errors.Add("Check input")
            Return rO
        End If

        ' All positions are found through the root order tied to the input's associated order
        ' info. Without it, there is nothing to measure.
        Dim rootO = e.garleDor.Order.GetAssociatedRootOrder(e.AssociatedOrderInfo)
        If rootO Is Nothing Then
            rO.Errors.Add("Not enough Associated Order Numbers")
            Return rO
        End If

        Dim act As New List(Of Tuple(Of String, AccountPosition.EnumLongShort))
        ' Reduces the order history to unique symbol and side pairs. For example, two long buys of
        ' one symbol and one short of another give two entries, so each position is looked up
        ' once.
        rootO.OrderHistory.ForEach(Sub(o)
                                       Dim itm As Tuple(Of String, AccountPosition.EnumLongShort) = New Tuple(Of String, AccountPosition.EnumLongShort)(o.symbol, If(o.IsSoldShort, AccountPosition.EnumLongShort.Short, AccountPosition.EnumLongShort.Long))
                                       If Not act.Any(Function(u)
                                                          Return CommonShared.StringEquals(o.symbol, u.Item1) AndAlso u.Item2 = itm.Item2
                                                      End Function) Then
                                           act.Add(itm)
                                       End If
                                   End Sub)

        If act.Count = 0 Then
            rO.Errors.Add("No accounts found.HPMultLegProfitManagerInput")
            Return rO
        End If
        'Retunrs both long and short positions!
        Dim positions = e.garleDor.Order.GetAccountPositionsBySymbol(rootO.accountID, act)
        Dim tmpGain As Decimal

        ' Requires at least Minimum_Orders_Must_Exist positions (default 2). This keeps a partly
        ' opened hedge from being acted on.
        If Not rootO Is Nothing AndAlso positions.Count >= e.Minimum_Orders_Must_Exist Then

            ' A Unit of 0 sums amount gains and 1 sums percent gains, using unrealized or realized
            ' figures per Use_Unrealized_Gain. Any other value leaves tmpGain at zero.
            Select Case e.Unit
                Case 0
                    If e.Use_Unrealized_Gain Then
                        tmpGain = positions.Sum(Function(p) p.UnrealizedGain)
                    Else
                        tmpGain = positions.Sum(Function(p) CDec(p.Gain))
                    End If
                Case 1
                    If e.Use_Unrealized_Gain Then
                        tmpGain = positions.Sum(Function(p) p.Unrealized_PCT_Gain)
                    Else
                        tmpGain = positions.Sum(Function(p) p.GainPCTN)
                    End If
            End Select

            ' Starts true. Every branch below replaces it before it decides whether a signal is
            ' emitted.
            Dim tmp As Boolean = True
            Select Case e.Trigger_Action
                Case HPMultLegProfitManagerInput.EnumOrderLegTriggerAction.Trail
                    ' Trail state lives in the session so it survives between calls, read with
                    ' False and 0 as fallbacks. Once IsTrailing is set, the entry comparison is
                    ' skipped on later calls.
                    Dim isTrailing As Boolean = e.Session("IsTrailing", False)
                    Dim trailWatchPrice As Decimal = e.Session("TrailingPrice", 0)
                    Dim tmpTrail As Boolean = True
                    If Not isTrailing Then
                        tmp = CommonShared.CompareValues(tmpGain, e.Trigger_When, e.Trigger_Range_1, e.Trigger_Range_2)
                        ' Trail_Condition narrows arming. Negative_Profit_Only needs the total at
                        ' or below Trigger_Range_2, and Positive_Profit_Only needs it at or above
                        ' Trigger_Range_1.
                        Select Case e.Trail_Condition
                            Case HPMultLegProfitManagerInput.EnumTrailWatchType.Negative_Profit_Only
                                tmpTrail = tmpGain <= e.Trigger_Range_2
                            Case HPMultLegProfitManagerInput.EnumTrailWatchType.Positive_Profit_Only
                                tmpTrail = tmpGain >= e.Trigger_Range_1
                            Case HPMultLegProfitManagerInput.EnumTrailWatchType.Positive_And_Negative_Profit
                                tmpTrail = tmp
                        End Select
                    End If

                    ' Arms the trail and seeds the watch level with the current total. On this
                    ' call tmp becomes watch > gain + Trail_Amount, which is false for a
                    ' non-negative trail, so arming itself emits no signal.
                    If tmpTrail AndAlso Not isTrailing AndAlso tmp Then
                        isTrailing = True
                        trailWatchPrice = tmpGain
                        e.Session("IsTrailing") = isTrailing
                    End If
                    If isTrailing Then
                        ' Fires once the total falls more than Trail_Amount below the best total
                        ' seen. With a peak of 0.9 and a trail of 0.2, a total of 0.65 fires (0.9
                        ' > 0.85), while 0.75 does not (0.9 > 0.95 is false).
                        tmp = trailWatchPrice > tmpGain + e.Trail_Amount
                        ' Ratchets the watch level up to new highs only, so later drops are
                        ' measured from the peak.
                        trailWatchPrice = Math.Max(tmpGain, trailWatchPrice)
                        e.Session("TrailingPrice") = trailWatchPrice
                    End If
                ' Stop mode has no memory. Each call compares the current total against the
                ' trigger levels.
                Case HPMultLegProfitManagerInput.EnumOrderLegTriggerAction.Stop
                    tmp = CommonShared.CompareValues(tmpGain, e.Trigger_When, e.Trigger_Range_1, e.Trigger_Range_2)
            End Select
            ' The emitted item uses index 0, the current time and the configured signal type.
            If tmp Then
                rO.Data.Add(New SignalOutputItem(0, MyBase.Now, e.Signals))
            End If
        Else
            ' Reached when fewer positions than Minimum_Orders_Must_Exist are found. It reuses the
            ' same message as a missing root order.
            rO.Errors.Add("Not enough Associated Order Numbers")
        End If

        Return rO
    End Function

End Class
