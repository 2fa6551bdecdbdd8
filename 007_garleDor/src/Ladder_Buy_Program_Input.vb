' Holds the settings for a ladder buy program and the arithmetic that maps prices onto ladder
' segments. The constructor sets the trigger defaults. The segment helpers compute a segment's
' center and edges from a base price, Step_Size and a segment index. Other checks take a
' Ladder_Buy_Program_State: MovementIsValid compares the current and previous segment indices
' against Trigger_Behavior. CanAllowNewTrade applies repeat blocking by counting orders already
' recorded in the current segment. IsOverMaximumOrderLimit caps the total number of orders. None
' of these helpers change the session state; each reads only the arguments it is given plus this
' object's settings.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Abstracts.CommonShared
Imports garleDor.Interfaces
Imports garleDor.Attributes
Imports garleDor.Rules

<Serializable>
Public Class Ladder_Buy_Program_Input
    Inherits Buy_Manager_SimpleInput
    Implements IGenerateDataFormDisplayRules

    ''' <summary>
    ''' The defaults are bid-price triggering on upward moves, with repeat blocking on and one order
    ''' per step. The backing field is assigned directly, bypassing the setter's clamp, which 1
    ''' would pass anyway.
    ''' </summary>
    Public Sub New()
        Trigger_Price = EnumQuotePriceType.Company_Stock_Bid
        Trigger_Behavior = EnumBuySourceType.Upward_Move
        Use_Repeat_Blocking = True
        _Orders_Allowed_Per_Step = 1
        Maximum_Segment_Difference = 1
    End Sub

    Public Overrides Function GetIconName(a As AddinClassInfo) As String
        Return "Addin_Ladder_Buy_Program.png"
    End Function

#Region "Ladder"

    <FormSeparatorAttribute("Ladder")>
    Public Property Step_Size As Decimal

    ''' <summary>
    ''' The setter clamps this value to the range 0 to 1, so 1.5 becomes 1 and -0.2 becomes 0.
    ''' </summary>
    Private _Step_Range As Decimal = 0.75

    <Display(Description:="Specifies percentage of step size in which the segment is valid. For example : for a step size of $1.00 : .75 would represent a true range of $.75. ")>
    Public Property Step_Range As Decimal
        Get
            Return _Step_Range
        End Get
        Set(value As Decimal)
            If value > 1 Then value = 1
            If value < 0 Then value = 0
            _Step_Range = value
        End Set
    End Property

    <Display(Description:="Specifies what type of price will trigger buy.")>
    Public Property Trigger_Price As EnumQuotePriceType

#End Region


#Region "Trigger"

    ''' <summary>
    ''' Take_No_Action falls to Case Else in MovementIsValid, so no movement is ever valid under it.
    ''' </summary>
    Public Enum EnumBuySourceType
        Take_No_Action
        Upward_Move
        Downward_Move
        Either_Up_Or_Down
    End Enum

    Public Property Trigger_Behavior As EnumBuySourceType

#End Region

#Region "Order"

    <Display(Description:="Price type to place order.")>
    <FormSeparator("Order")>
    Public Property Order_Type As EnumLadderOrderType

    Public Enum EnumLadderOrderType
        Market
        Limit_At_Ask
        Limit_At_Mid
        Limit_At_Bid
        Limit_At_Ladder_Step_Center
        Limit_At_Ladder_Step_Upper_Edge
        Limit_At_Ladder_Step_Lower_Edge
    End Enum

    <Display(Description:="Amount to offset limit order.")>
    Public Property Limit_Offset As Decimal

    <Display(Description:="SPecifies the maximum orders that will be placed. Zero denotes no limit.")>
    Public Property Maximum_Orders As Integer


#End Region

#Region "Blocking & Constraints"

    <Display(Description:="If enabled, the solution is directed to ignore price levels that order were previously placed at.")>
    <FormSeparator("Blocking & Constraints")>
    Public Property Use_Repeat_Blocking As Boolean

    <Display(Description:="Specifies previous order to be confirmed before placing new order.")>
    Public Property Confirm_Order_Placement As Boolean

    Private _Orders_Allowed_Per_Step As Integer

    <Display(Description:="When 'Use Repeat Block' is enabled, this vale determines how many orders are allowed per segment.")>
    Public Property Orders_Allowed_Per_Step As Integer
        Get
            Return _Orders_Allowed_Per_Step
        End Get
        Set(value As Integer)
            ' Values below 1 are raised to 1, so repeat blocking always leaves room for at least
            ' one order per segment.
            If value < 1 Then value = 1
            _Orders_Allowed_Per_Step = value
        End Set
    End Property

    Private Property Maximum_Segment_Difference As Integer

#End Region

    ''' <summary>
    ''' This delegates to the base class and adds no display rules of its own.
    ''' </summary>
    Public Overrides Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule
        Return MyBase.GetDataFormDisplayRules(PropertyName)

    End Function

    <HideFormMember()>
    Public Overrides Property Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval
    <HideFormMember()>
    Public Overrides Property Time_Span As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan


    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' The symbol is concatenated ahead of the format string, and the six placeholders show
            ' the apply flags next to their values.
            Return String.Format(MyBase.Symbol & " AS({0}) S({1}) AQ({2}) Q({3}) AOA({4}) OA({5}) ", Apply_Symbol.ToString, [Symbol].ToString, Apply_Quantity.ToString, orderedQuantity.ToString, Apply_Order_Action.ToString, OrderAction.ToString)
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    Public Function IsInRange(o As OrderHistoryReference, s As Ladder_Buy_Program_State) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Segment n spans from base + n*Step_Size up to base + (n+1)*Step_Size, so the lower edge
    ''' equals that start. With a base of 100, a step of 1 and segment 2, the edge is 102.
    ''' </summary>
    Public Function GetSegmentLowerEdge(LadderBasePrice As Decimal, CurrentSegment As Integer) As Decimal
        Return GetSegmentCenter(LadderBasePrice, CurrentSegment) - (Step_Size / 2)
    End Function

    ''' <summary>
    ''' With a base of 100, a step of 1 and segment 2, the upper edge is 103; negative segment
    ''' indices fall below the base price.
    ''' </summary>
    Public Function GetSegmentUpperEdge(LadderBasePrice As Decimal, CurrentSegment As Integer) As Decimal
        Return GetSegmentCenter(LadderBasePrice, CurrentSegment) + (Step_Size / 2)
    End Function

    ''' <summary>
    ''' The center is the segment start plus half a step, e.g. 100 + 1*2 + 0.5 = 102.5.
    ''' </summary>
    Public Function GetSegmentCenter(LadderBasePrice As Decimal, CurrentSegment As Integer) As Decimal
        Return (LadderBasePrice + (Step_Size * CurrentSegment)) + (Step_Size / 2)
    End Function

    ''' <summary>
    ''' The band is Step_Range of the step, centered on the segment center, with an inclusive top
    ''' and an exclusive bottom. With a base of 100, a step of 1, a range of 0.75 and segment 2, the
    ''' center is 102.5 and the half-width is 0.375, so 102.875 passes while 102.125 and 102.9 fail.
    ''' </summary>
    Public Function PriceIsWithinSegmentTolerance(LadderBasePrice As Decimal, CurentPrice As Decimal, CurrentSegment As Integer) As Boolean 'For Failure Retries
        Dim NewRetryOrderRange As Decimal = Step_Size / 2
        Dim RangeModifier = (Step_Size * Step_Range) / 2
        Dim SegmentCenter As Decimal = GetSegmentCenter(LadderBasePrice, CurrentSegment)
        Dim SegmentTop As Decimal = SegmentCenter + RangeModifier
        Dim SegmentBottom As Decimal = SegmentCenter - RangeModifier
        Return SegmentTop >= CurentPrice AndAlso CurentPrice > SegmentBottom
    End Function

    ''' <summary>
    ''' Only segment indices are compared, not prices, so staying in the same segment is never a
    ''' valid move.
    ''' </summary>
    Public Function MovementIsValid(SessionState As Ladder_Buy_Program_State) As Boolean

        Select Case Trigger_Behavior
            Case EnumBuySourceType.Upward_Move
                Return SessionState.CurrentSegment > SessionState.PreviousSegment
            Case EnumBuySourceType.Downward_Move
                Return SessionState.CurrentSegment < SessionState.PreviousSegment
            Case EnumBuySourceType.Either_Up_Or_Down
                Return SessionState.CurrentSegment <> SessionState.PreviousSegment
            Case Else
                Return False
        End Select

    End Function

    ''' <summary>
    ''' With blocking on, a trade is allowed while the current segment holds fewer orders than
    ''' Orders_Allowed_Per_Step; a segment not yet recorded always allows one. With one allowed and
    ''' one already placed, the result is False.
    ''' </summary>
    Public Function CanAllowNewTrade(s As Ladder_Buy_Program_State) As Boolean
        If Use_Repeat_Blocking Then
            If s.SegmentExist(s.CurrentSegment) Then Return Orders_Allowed_Per_Step > s.Segments(s.CurrentSegment).Orders Else Return True
        Else
            Return True
        End If
    End Function

    Public Function IsOverMaximumOrderLimit(l As Integer) As Boolean
        ' The argument is compared as a count that has reached the limit: with Maximum_Orders set
        ' to 3, a count of 3 returns True.
        If Maximum_Orders = 0 Then Return False
        Return l >= Maximum_Orders
    End Function

End Class
