''' <summary>
''' Runs a ladder buy rule. On each call it finds how many step-sized bands the trigger price sits
''' above or below the quote's open, and it may place one buy order through the inherited simple buy
''' manager. The state class holds the current and previous band, an order count for each band, the
''' GUIDs of placed orders and a running total. Each call restores that state as XML from the
''' input's session under "Ladder_Buy_Program_State" and writes it back there. LadderSegment pairs a
''' band index with an order count and serializes to "index,orders"; the state joins these pairs
''' with colons.
''' </summary>
<Serializable>
Public Class Ladder_Buy_Program_State
    Inherits Abstracts.SuperSubBaseAbstract

    Public Property PreviousSegment As Integer

    Public Property SessionStart As DateTime

    Public Property CurrentSegment As Integer

    Public Property OrderGUIDs As List(Of String) = New List(Of String)

    Public Property Segments As Dictionary(Of Integer, LadderSegment) = New Dictionary(Of Integer, LadderSegment)

    Public Property PreviousSegmentIsSet As Boolean

    Public Property TotalOrdersPlaced As Integer

    ''' <summary>
    ''' If the index is already present, the stored segment gains exactly one order, whatever
    ''' e.Orders holds. A new index stores the passed object as is, keeping its count.
    ''' </summary>
    Public Sub AddSement(e As LadderSegment)

        If Segments.ContainsKey(e.Index) Then
            Segments(e.Index).Increment()
        Else
            Segments.Add(e.Index, e)
        End If
    End Sub

    Public Overrides Function Save() As XElement
        Dim X As XElement = MyBase.Save()

        If Segments.Any Then
            ' Segments are written as "index,orders" pairs joined by ":". For example, band 1 with
            ' 2 orders and band -1 with 1 order give "1,2:-1,1". Empty collections write no
            ' attribute, and Load reads a missing attribute as empty.
            SaveAttributeShared(X, "SegmentItems", String.Join(":", (From s As KeyValuePair(Of Integer, LadderSegment) In Segments Select s.Value.ToSimpleString).ToArray))
        End If

        If OrderGUIDs.Any Then
            SaveAttributeShared(X, "OrderGUIDItems", String.Join(",", OrderGUIDs.ToArray))
        End If
        Return X
    End Function

    Public Overrides Sub Load(e As XElement)
        MyBase.Load(e)

        ' Clearing first makes Load replace the lists rather than merge into them, so loading
        ' twice does not double them.
        Segments.Clear()
        OrderGUIDs.Clear()

        If e.Attribute("OrderGUIDItems") IsNot Nothing Then
            OrderGUIDs.AddRange(LoadAttributeShared(e, "OrderGUIDItems", Nothing).Split(","))
        End If

        If e.Attribute("SegmentItems") IsNot Nothing Then
            ' Each piece becomes a new LadderSegment. A repeated index in the text adds one order
            ' to the existing entry instead of adding its own count.
            For Each s As LadderSegment In From i As String In LoadAttributeShared(e, "SegmentItems", Nothing).Split(":") Select New LadderSegment(i)
                AddSement(s)
            Next
        End If

    End Sub

    Public Function SegmentExist(index As Integer) As Boolean
        Return Segments.ContainsKey(index)
    End Function

End Class

<Serializable>
Public NotInheritable Class LadderSegment
    Inherits Abstracts.SuperSubBaseAbstract

    Public Property Index As Integer

    Public Property Orders As Integer

    Sub New()

    End Sub

    Sub New(s As String)
        FromSimpleString(s)
    End Sub

    Sub Increment()
        Orders += 1
    End Sub

    ''' <summary>
    ''' The text is "index,orders". If a part is missing or not numeric, the exception is swallowed
    ''' and the fields keep what they held, which is 0 on a new instance.
    ''' </summary>
    Public Sub FromSimpleString(s As String)
        Dim A As String() = s.Split(",")
        Try
            Index = A(0)
            Orders = A(1)
        Catch ex As Exception

        End Try

    End Sub

    Public Function ToSimpleString() As String
        Dim B() As Object = {Index, Orders}
        Return String.Join(",", B)
    End Function

End Class

<Serializable>
Public NotInheritable Class Ladder_Buy_Program
    Inherits Buy_Manager_Simple

    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Return New Addin.AddinClassInfo With {.Title = "[i] Ladder Buy Program", .Description = "Systematically places a simple Buy order based on various parameters and price section levels.",
                                                                 .UniqueGUID = "94AD8A9F-45B0-4833-B79D-F25DDBDEEFBB",
                                                                 .AddinType = Addin.AddinClassInfo.EnumAddinType.IDE_Class, .Version = 1, .Released = New Date(2016, 7, 14)}
        End Get
    End Property

    ''' <summary>
    ''' If the input is invalid, this returns early with the input's errors, or with a generic
    ''' message when there are none. Otherwise it takes the quote for the explicit symbol or for the
    ''' associated order's symbol.
    ''' </summary>
    Public Overloads Function GetData(e As Ladder_Buy_Program_Input) As Addin.StrategyUtilityOutput

        Dim Output As New Addin.StrategyUtilityOutput
        If Not e.IsValid Then
            Output.Errors.Clear()
            Output.Errors.Add(e.Errors)

            If Not Output.Errors.HasErrors Then
                Output.Errors.Add("Check input")
            End If
            Return Output
        End If

        Dim Quote As Abstracts.Quote
        If e.Apply_Symbol Then
            Quote = e.garleDor.Data.Quote(e.Symbol)
        Else
            Quote = e.garleDor.Data.Quote(e.AssociatedOrderInfo.AssociatedOrder.symbol)
        End If

        If Quote.IsDataReady Then


            Dim StateItem As New Ladder_Buy_Program_State
            ' SessionStart is set from the data source clock before any saved session state is
            ' loaded over this object.
            StateItem.SessionStart = e.DataSourceContext.CurrentTime

            If e.Session.ContainsKey("Ladder_Buy_Program_State") Then
                StateItem.LoadFromXMLPart(e.Session("Ladder_Buy_Program_State", Nothing))
            End If

            ' This return happens before FinishUp, so the session state is not written back on
            ' this path.
            If e.IsOverMaximumOrderLimit(StateItem.TotalOrdersPlaced) Then
                Output.Errors.Add("Over ladder order maximum limit")
                Return Output
            End If

            Dim PreviousPrice As Decimal = Quote.[open]

            Dim CurrentPrice As Decimal = Quote.GetPriceFromPriceType(e.Trigger_Price)

            Dim PreviousSegment As Integer = StateItem.CurrentSegment

            ' This gives the band number relative to the open. With open 100, trigger 103.7 and
            ' step 2, the result is floor(1.85) = 1. A trigger of 99 gives floor(-0.5) = -1, so
            ' bands below the open are negative.
            StateItem.CurrentSegment = Math.Floor((CurrentPrice - PreviousPrice) / e.Step_Size)

            If Not StateItem.PreviousSegmentIsSet Then
                StateItem.PreviousSegment = StateItem.CurrentSegment
                StateItem.PreviousSegmentIsSet = True
            End If

            ' When the band has changed since the last saved call, the previous band becomes the
            ' band that was saved last time.
            If PreviousSegment <> StateItem.CurrentSegment Then
                StateItem.PreviousSegment = PreviousSegment
            End If

            ' Both input checks must pass. On failure the code jumps to FinishUp, so the updated
            ' band values are still saved.
            Dim CanAllowMovement As Boolean = e.PriceIsWithinSegmentTolerance(PreviousPrice, CurrentPrice, StateItem.CurrentSegment) AndAlso e.MovementIsValid(StateItem)
            If Not CanAllowMovement Then
                Output.Errors.Add("No task ")
                GoTo FinishUp
            End If

            Dim RootOrder As Abstracts.Order = e.garleDor.Order.GetAssociatedRootOrder(e.AssociatedOrderInfo)
            If RootOrder Is Nothing Then
                Output.Errors.Add("Root Order does not exist")
                GoTo FinishUp
            End If
            'Get last ladder order GUID
            'Determine has confirmed.

            If e.Confirm_Order_Placement Then
                ' When confirmation is required, a new order waits until the last placed GUID
                ' appears in the root order's history. The error added here does not jump; it
                ' blocks placement further down, and the state is still saved.
                If StateItem.OrderGUIDs.Any() Then
                    Dim lastOrderGuid As String = StateItem.OrderGUIDs.LastOrDefault()
                    If Not RootOrder.OrderHistory.Where(Function(o) (o IsNot Nothing AndAlso o.ItemGUID = lastOrderGuid)).Any() Then
                        Output.Errors.Add("Order Not confirmed yet")
                    End If
                End If
            End If

            If Not Output.Errors.HasErrors Then
                If e.CanAllowNewTrade(StateItem) Then

                    ' These inherited fields are set on this instance just before MyBase.GetData
                    ' runs, and its result replaces Output. Each order gets a fresh GUID, which is
                    ' later recorded and used for the confirmation check.
                    GUIDOverride = Guid.NewGuid.ToString
                    PriceType = Abstracts.OrderBase.EnumPriceType.Limit
                    Select Case e.Order_Type
                        Case Ladder_Buy_Program_Input.EnumLadderOrderType.Limit_At_Ask
                            LimitPrice = Quote.GetPriceFromPriceType(Abstracts.CommonShared.EnumQuotePriceType.Ask_Price)
                        Case Ladder_Buy_Program_Input.EnumLadderOrderType.Limit_At_Bid
                            LimitPrice = Quote.GetPriceFromPriceType(Abstracts.CommonShared.EnumQuotePriceType.Bid_Price)
                        Case Ladder_Buy_Program_Input.EnumLadderOrderType.Limit_At_Mid
                            LimitPrice = Quote.GetPriceFromPriceType(Abstracts.CommonShared.EnumQuotePriceType.MidPrice)
                        Case Ladder_Buy_Program_Input.EnumLadderOrderType.Limit_At_Ladder_Step_Center
                            LimitPrice = e.GetSegmentCenter(PreviousPrice, StateItem.CurrentSegment)
                        Case Ladder_Buy_Program_Input.EnumLadderOrderType.Limit_At_Ladder_Step_Lower_Edge
                            LimitPrice = e.GetSegmentLowerEdge(PreviousPrice, StateItem.CurrentSegment)
                        Case Ladder_Buy_Program_Input.EnumLadderOrderType.Limit_At_Ladder_Step_Upper_Edge
                            LimitPrice = e.GetSegmentUpperEdge(PreviousPrice, StateItem.CurrentSegment)
                        Case Ladder_Buy_Program_Input.EnumLadderOrderType.Market
                            PriceType = Abstracts.OrderBase.EnumPriceType.Market

                            LimitPrice = 0
                    End Select

                    ' The offset applies only to limit prices; Market keeps its price at 0 with no
                    ' offset. For example, a bid of 50.10 with an offset of -0.05 gives 50.05.
                    If PriceType = Abstracts.OrderBase.EnumPriceType.Limit Then
                        LimitPrice += e.Limit_Offset
                    End If

                    Output = MyBase.GetData(e)
                    ' Only a successful base call updates the state. The previous band is set to
                    ' the current one, the GUID is appended, the band's count goes up and the
                    ' total counted against the maximum limit goes up.
                    If Not Output.Errors.HasErrors Then
                        StateItem.PreviousSegment = StateItem.CurrentSegment
                        StateItem.OrderGUIDs.Add(GUIDOverride)

                        Dim SegmentItem As New LadderSegment
                        SegmentItem.Index = StateItem.CurrentSegment
                        SegmentItem.Orders = 1
                        StateItem.AddSement(SegmentItem)

                        StateItem.TotalOrdersPlaced += 1
                    End If

                Else
                    Output.Errors.Add("Order Already exist")
                End If
            End If
FinishUp:
            ' Every path after the data-ready check reaches this save, except the early return for
            ' the maximum limit.
            e.Session("Ladder_Buy_Program_State", Nothing) = StateItem.Save().ToString

        Else
            Output.Errors.Add("Quote not Ready input")
        End If
        Return Output
    End Function

End Class
