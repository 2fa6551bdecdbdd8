' Produces buy or sell signals by comparing, for each candle in an OHLC chain, a trigger price of
' one candle against a level taken from another candle. AboveBelowPreviousBar.GetData validates
' its AboveBelowPreviousBarInput and fetches the chain and quote through that input. It then picks
' a source candle and a comparison candle for each index according to the selection type and
' passes them to COMPARE, which answers bullish, bearish or neutral. The input class holds the
' settings, clamps their ranges and tells the data form which fields to show or hide. In
' executed-order mode, the entry price, the entry time and the comparison candle are cached in the
' input's session so that later passes reuse them.
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Attributes
Imports garleDor.Collections
Imports garleDor.Data
Imports garleDor.Enums
Imports System.ComponentModel.DataAnnotations
Imports System.Xml.Serialization
Imports garleDor.Interfaces
Imports garleDor.Rules

''' <summary>
''' Sealed signal whose output is built in GetData and then handed to the base class Process before
''' it is returned.
''' </summary>
<Serializable()>
Public NotInheritable Class AboveBelowPreviousBar
    Inherits LocalSignalBase

    ''' <summary>
    ''' Builds a new descriptor on every read, registering the class as a Strategy_Signal add-in at
    ''' version 3 under a fixed identifier.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Return New AddinClassInfo() With {
                .UniqueGUID = "0D9D236C-AAA6-430B-94AB-4B896DDFA42D",
                .AddinType = Addin.AddinClassInfo.EnumAddinType.Strategy_Signal,
                .Title = "[i] Above Below Previous Bar",
                .Description = "Signals buy or sell when comparing current to previous candle(s).",
                .QuickInfoURL = "https://help.example/strategies/signals/above-below-previous-bar.htm",
                .Version = 3
            }
        End Get
    End Property


    Public Function GetData(ByVal e As AboveBelowPreviousBarInput) As SignalOutput

        Dim rtn As New SignalOutput
        ' On invalid input, no market data is requested and the output carries only the input's
        ' errors.
        If Not e.IsValid Then
            rtn.Errors.Clear()
            rtn.Errors.Add(e.Errors)
            ' Makes sure the output holds at least one error message even when the input reported
            ' none.
            If Not rtn.Errors.HasErrors Then rtn.Errors.Add("Check input")
        Else
            Dim dataOhlc As HistoricalDataPointChain = e.garleDor.Data.OHLC(e)
            Dim q As Quote = e.garleDor.Data.Quote(e.Symbol)

            Dim chainCount As Integer = dataOhlc.Data.Count
            ' Without a processable quote or at least one candle, nothing is emitted and Process
            ' is not called.
            If e.SolutionCanProcess(q) AndAlso chainCount > 0 Then

                Dim minCandleIndex As Integer
                Select Case e.Candle_Selection_Type
                    Case AboveBelowPreviousBarInput.EnumCandleSelectionType.From_Source_To_Target_Candle
                        ' The first index evaluated must leave room for the farthest lookback; for
                        ' example, Source 1 and Target 3 give 3, so indexes 0 to 2 are never
                        ' targets.
                        minCandleIndex = Math.Max(0, Math.Max(e.Target_Candle_Index, e.Source_Candle_Index))
                    Case Else
                        minCandleIndex = Math.Max(0, e.Candles)
                End Select

                ' If the chain is no longer than that first index, the loop is skipped but Process
                ' still runs on the empty output.
                If chainCount > minCandleIndex Then

                    Dim orderPrice As Decimal
                    Dim entryExecutedTime As Date

                    If e.Candle_Selection_Type = AboveBelowPreviousBarInput.EnumCandleSelectionType.From_Executed_Order Then

                        ' Session values from an earlier call take priority; the defaults of 0 and
                        ' Now mean that nothing is cached yet.
                        orderPrice = CDec(e.Session.Item("OrderPrice", 0))
                        entryExecutedTime = CDate(e.Session.Item("EntryExecutedTime", Now))

                        ' Only when no price is cached does the code fall back to the associated
                        ' order, preferring its recorded entry fill and otherwise looking up the
                        ' order itself.
                        If orderPrice = 0 AndAlso e.AssociatedOrderInfo IsNot Nothing AndAlso e.AssociatedOrderInfo.HasOrderInfo Then
                            If e.AssociatedOrderInfo.HasEntryInfo Then
                                orderPrice = e.AssociatedOrderInfo.EntryExecutedPrice
                                entryExecutedTime = e.AssociatedOrderInfo.EntryExecutedTime
                            Else
                                Dim o As Order = e.garleDor.Order.GetAssociatedOrder(e.AssociatedOrderInfo)
                                If o IsNot Nothing Then
                                    orderPrice = o.ResponseExecutedPrice
                                    entryExecutedTime = o.ResponseExecutedTime
                                End If
                            End If

                            ' Caches the found price and time, even if the lookup found nothing,
                            ' so the next call reads them from the session.
                            e.Session.Item("OrderPrice", Nothing) = orderPrice
                            e.Session.Item("EntryExecutedTime", Nothing) = entryExecutedTime

                        End If


                    End If


                    ' Every index from the minimum to the last candle becomes a target, so one
                    ' call can emit a signal for each historical bar.
                    For i As Integer = minCandleIndex To chainCount - 1

                        Dim target As HistoricalDataPoint = dataOhlc.Data.ElementAtOrDefault(i)
                        Dim source As HistoricalDataPoint
                        Dim near As HistoricalDataPoint

                        Select Case e.Candle_Selection_Type
                            Case AboveBelowPreviousBarInput.EnumCandleSelectionType.From_Source_To_Target_Candle
                                ' The comparison candle is the one farther back and the source is
                                ' the nearer one; with Source 1, Target 3 and i 5, the level comes
                                ' from candle 2 and the trigger from candle 4.
                                near = dataOhlc.Data.ElementAtOrDefault(i - Math.Max(e.Target_Candle_Index, e.Source_Candle_Index))
                                source = dataOhlc.Data.ElementAtOrDefault(i - Math.Min(e.Target_Candle_Index, e.Source_Candle_Index))
                            Case AboveBelowPreviousBarInput.EnumCandleSelectionType.From_Current_Candle
                                source = target
                                ' The trigger is read from the target itself; with Candles 2 and i
                                ' 4, the level comes from candle 4 minus 2, which is candle 2.
                                near = dataOhlc.Data.ElementAtOrDefault(i - e.Candles)
                            Case AboveBelowPreviousBarInput.EnumCandleSelectionType.From_Market_Open
                                source = target
                                ' Every target is compared against the first candle in the chain.
                                near = dataOhlc.Data.ElementAtOrDefault(0)
                            Case AboveBelowPreviousBarInput.EnumCandleSelectionType.From_Executed_Order

                                ' Initialize both source and near candles
                                source = Nothing
                                ' Both stay Nothing when no order price is known, so COMPARE
                                ' yields Neutral and no signal is added.
                                near = Nothing

                                If orderPrice > 0 Then

                                    ' We have the executed price
                                    ' Set the source candle as current one
                                    source = target

                                    ' Check if we already created the near candle
                                    If e.Session.Item("EntryCandle", Nothing) = Nothing Then

                                        ' The comparison candle is counted back from the last
                                        ' candle dated at or before the entry's snap point;
                                        ' Candles 0 takes that candle and Candles 1 takes the one
                                        ' before it.
                                        Dim snapDate As Date = dataOhlc.GetSnapPoint(entryExecutedTime)

                                        ' We do NOT have the near candle, let's select it
                                        ' and save it into the session
                                        ' Far step 1: filter down the candles to the entry candle
                                        near = dataOhlc.Data.Where(Function(u) u IsNot Nothing AndAlso
                                                                   u.Date <= snapDate).Reverse().Skip(e.Candles).FirstOrDefault
                                        If near IsNot Nothing Then
                                            ' Stored as serialized XML text so later iterations
                                            ' and later calls compare against the same entry
                                            ' candle.
                                            e.Session.Item("EntryCandle", Nothing) = near.Save().ToString
                                        End If

                                    Else

                                        ' We already have the entry candle set for this trade
                                        ' We just need to create it back from the session
                                        near = New HistoricalDataPoint
                                        ' Rebuilds the cached entry candle from its saved XML
                                        ' text.
                                        near.LoadFromXMLPart(CStr(e.Session.Item("EntryCandle", Nothing)))

                                    End If

                                End If

                        End Select

                        ' A buy is priced at the target's low and a sell at its high, both stamped
                        ' with the target's date; Neutral adds nothing.
                        Select Case COMPARE(near, source, e, q)
                            Case DataHelper.BullBearBehavior3Options.Bullish
                                rtn.Data.Add(New SignalOutputItem(target.Low, target.Date, SignalOutputItem.EnumSignalType.Buy))
                            Case DataHelper.BullBearBehavior3Options.Bearish
                                rtn.Data.Add(New SignalOutputItem(target.High, target.Date, SignalOutputItem.EnumSignalType.Sell))
                        End Select
                    Next

                End If ' minimum candle index read check

                ' Lets the base class post-process the collected signals and errors in place.
                Process(rtn, e)

            End If


        End If
        Return rtn

    End Function

    ''' <summary>
    ''' A is the candle supplying the level, B supplies the trigger price, C carries the settings
    ''' and D is the quote used for offset conversion.
    ''' </summary>
    Private Function COMPARE(ByVal A As HistoricalDataPoint, ByVal B As HistoricalDataPoint, ByVal C As AboveBelowPreviousBarInput, ByVal D As Quote) As DataHelper.BullBearBehavior3Options

        ' A missing candle, for example beyond the chain or with no entry found, never produces a
        ' signal.
        If A Is Nothing OrElse B Is Nothing Then Return DataHelper.BullBearBehavior3Options.Neutral

        ' The level is either a fraction of A's bar or one of A's named price points; the offset
        ' amount is then added to it.
        Dim u As Decimal = If(C.Use_Custom_Percentage_Of_Bar, A.GetBarPercentage(C.Percentage_Of_Bar_Type, C.Custom_Percentage_Of_Bar), A.GetPricePointValue(C.Bullish_When_Above))
        u += MarketMath.GetOffsetPrice(u, C.Offset, C.Offset_Unit, D)
        ' For example, a level of 100 and a trigger of 101 match Above, while a trigger of exactly
        ' 100 matches neither direction.
        Dim v As Decimal = B.GetPricePointValue(C.Trigger_Price)

        Dim wasfound As Boolean
        Select Case C.Bullish_When
            Case DataHelper.EnumLevelAboveBelowType.Above
                wasfound = (v > u)
            Case DataHelper.EnumLevelAboveBelowType.Below
                wasfound = (v < u)
        End Select

        ' A met condition maps to one direction only, fixed by GenerateSignals, so a single
        ' instance emits either buys or sells.
        If wasfound Then
            Select Case C.GenerateSignals
                Case SignalOutputItem.EnumSignalMinimalTypes.Buy
                    Return DataHelper.BullBearBehavior3Options.Bullish
                Case SignalOutputItem.EnumSignalMinimalTypes.Sell
                    Return DataHelper.BullBearBehavior3Options.Bearish
            End Select
        End If

        Return DataHelper.BullBearBehavior3Options.Neutral

    End Function

End Class


''' <summary>
''' Settings for AboveBelowPreviousBar; the setters clamp values, and two interfaces drive the data
''' form's field visibility and the options in one of its lists.
''' </summary>
<Serializable()>
Public NotInheritable Class AboveBelowPreviousBarInput
    Inherits LocalSignalInputBase
    Implements ICreateCustomDataFormList
    Implements IGenerateDataFormDisplayRules

    ''' <summary>
    ''' Defaults compare a trigger one candle back against a level two candles back when the
    ''' source-to-target mode is used.
    ''' </summary>
    Private _Source_Candle_Index As Integer = 1
    Private _Target_Candle_Index As Integer = 2

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    <Display(Name:="Generate", Order:=-97)>
    Public Property GenerateSignals As SignalOutputItem.EnumSignalMinimalTypes = SignalOutputItem.EnumSignalMinimalTypes.Buy

    ''' <summary>
    ''' Hidden and fixed at Both, because the direction is chosen through GenerateSignals.
    ''' </summary>
    <HideFormMember>
    Public Overrides Property Include As SignalOutputItem.BuySellInclusionFilter = SignalOutputItem.BuySellInclusionFilter.Both

    <Display(Description:="Specifies what type of price will trigger signal.")>
    Public Property Trigger_Price As HistoricalDataPoint.EnumPricePointType = HistoricalDataPoint.EnumPricePointType.Open

#Region "Condition"

    <Display(Name:="When", Description:="Specifies when the condition is valid.")>
    <FormSeparatorAttribute("Condition")>
    Public Property Bullish_When As DataHelper.EnumLevelAboveBelowType = DataHelper.EnumLevelAboveBelowType.Above

    ''' <summary>
    ''' Changing this value makes the form re-query GetDataFormDisplayRules for the fields that
    ''' depend on it.
    ''' </summary>
    <FormDisplayTrigger>
    Public Property Use_Custom_Percentage_Of_Bar As Boolean

    <Display(name:="Where", Description:="Specifies the price point type used to calculate signal.")>
    Public Property Bullish_When_Above As HistoricalDataPoint.EnumPricePointType = HistoricalDataPoint.EnumPricePointType.High

    <Display(Description:="Specifies the type of calculation for percentage of candle value.")>
    Public Property Percentage_Of_Bar_Type As HistoricalDataPoint.EnumCustomPercentagePricePointType

    Private _Custom_Percentage_Of_Bar As Decimal = 0.5D

    <Display(Description:="Specifies the percentage of the candle as 'Where' price level. Range 0 to 1 : 0 represents the lower value or 0% and 1 the highest value of 100%")>
    Public Property Custom_Percentage_Of_Bar As Decimal
        Get
            Return _Custom_Percentage_Of_Bar
        End Get
        Set(ByVal value As Decimal)
            ' Values are held between 0 and 1, where 0 is the bottom of the bar and 1 is the top.
            _Custom_Percentage_Of_Bar = DataHelper.Constrain(value, 0, 1)
        End Set
    End Property

#End Region

#Region "Selection"

    ''' <summary>
    ''' Candle selection type
    ''' </summary>
    <FormDisplayTrigger>
    <Display(Description:="Specifies candle selection type.")>
    <FormSeparatorAttribute("Selection")>
    Public Property Candle_Selection_Type As EnumCandleSelectionType = EnumCandleSelectionType.From_Current_Candle

    Private _Candles As Integer = 1

    ''' <summary>
    ''' Days to lookback
    ''' </summary>
    <Display(Name:="Candle(s)", Description:="Number of candles to use when selecting which candles to compare from. Minimum value is 0.")>
    Public Property Candles As Integer
        Get
            Return _Candles
        End Get
        Set(value As Integer)
            ' Negative counts become 0, which means the current candle or, in executed-order mode,
            ' the entry candle itself.
            If value < 0 Then value = 0
            _Candles = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the behavior how the signal is triggered
    ''' </summary>
    <Display(Name:="Near Candle", Description:="Specifies the index ( candles back ) to select the source candle. 1 equals one candle back from current candle. Note near and far candles are always auto selected / corrected using max and min values.")>
    Public Property Source_Candle_Index As Integer
        Get
            Return _Source_Candle_Index
        End Get
        Set(ByVal value As Integer)
            ' A source index of 0 is allowed and points at the target candle itself.
            If value < 0 Then value = 0
            _Source_Candle_Index = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the number of candles to look back
    ''' </summary>
    <Display(Name:="Far Candle", Description:="Specifies the index ( candles back ) to select the far candle. 1 equals one candle back from current candle. Note near and far candles are always auto selected / corrected using max and min values.")>
    Public Property Target_Candle_Index As Integer
        Get
            Return _Target_Candle_Index
        End Get
        Set(ByVal value As Integer)
            ' The far index is held at 1 or more; GetData orders the two indexes by Max and Min,
            ' so swapping them changes nothing.
            If value < 1 Then value = 1
            _Target_Candle_Index = value
        End Set
    End Property

#End Region

#Region "Offset"

    <Display(Description:="Specifies offset unit.")>
    <FormSeparatorAttribute("Offset")>
    Public Property Offset_Unit As EnumAmountUnit = EnumAmountUnit.Percentage

    <Display(Description:="Specifies the amount to offset from selected previous candle.")>
    Public Property Offset As Decimal = 0

#End Region

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' Builds a short label from the symbol, candle count, level price point and direction,
            ' trimmed in case the symbol is empty.
            Return (MyBase.Symbol & String.Format(" c({0}) u({1}) r({2})", Me.Candles, Me.Bullish_When_Above.ToString, Bullish_When.ToString)).Trim
        End Get
    End Property

    Public Overrides Function IsValid() As Boolean
        ' Clears errors left by an earlier check so that only the base class validation decides
        ' the result.
        Errors.Clear()
        Return MyBase.IsValid
    End Function

    ''' <summary>
    ''' Each rule starts with the default layout and is inverted when the trigger property selects
    ''' the alternative, so the shown and hidden lists swap.
    ''' </summary>
    Public Function GetDataFormDisplayRules(ByVal PropertyName As String) As DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim dr As New DataFormDisplayRule
        Dim u, v As New List(Of String)
        Select Case PropertyName
            Case "Use_Custom_Percentage_Of_Bar"
                ' Show
                u.AddRange({"Bullish_When_Above"})
                v.AddRange({"Custom_Percentage_Of_Bar", "Percentage_Of_Bar_Type"})
                dr.HideProperties.AddRange(v)
                dr.ShowProperties.AddRange(u)
                ' With a custom percentage, the bar-fraction fields appear and the named price
                ' point is hidden.
                If Use_Custom_Percentage_Of_Bar Then dr.Invert()
            Case "Candle_Selection_Type"
                ' Show
                u.AddRange({"Candles", "Trigger_Using_Executed_Order"})
                v.AddRange({"Source_Candle_Index", "Target_Candle_Index"})
                dr.HideProperties.AddRange(v)
                dr.ShowProperties.AddRange(u)
                Select Case Candle_Selection_Type
                    Case EnumCandleSelectionType.From_Source_To_Target_Candle
                        ' Only the source-to-target mode shows the two index fields instead of the
                        ' candle count.
                        dr.Invert()
                End Select
        End Select
        Return dr
    End Function

    ''' <summary>
    ''' Supplies label and value pairs for a drop-down; any property other than Bullish_When_Above
    ''' gets an empty list.
    ''' </summary>
    Public Function GetCustomDataFormList(ByVal PropertyName As String) As List(Of KeyValuePair(Of String, String)) Implements ICreateCustomDataFormList.GetCustomDataFormList
        Dim rtn As New List(Of KeyValuePair(Of String, String))
        Select Case PropertyName
            Case "Bullish_When_Above"
                ' Lists each member of EnumPricePointType by name, with its integer value stored
                ' as text.
                For Each e As HistoricalDataPoint.EnumPricePointType In [Enum].GetValues(HistoricalDataPoint.EnumPricePointType.UnknownPeakType.GetType)
                    rtn.Add(New KeyValuePair(Of String, String)(e.ToString, CInt(e)))
                Next
                ' Adds a labelled entry using the CandleSegment value, shown after all the enum
                ' members.
                rtn.Add(New KeyValuePair(Of String, String)("Custom Percentage of Bar", CInt(HistoricalDataPoint.EnumPricePointType.CandleSegment)))
        End Select
        Return rtn
    End Function

    ''' <summary>
    ''' Chooses which two candles GetData compares for each target index.
    ''' </summary>
    Public Enum EnumCandleSelectionType
        From_Current_Candle
        From_Market_Open
        From_Executed_Order
        From_Source_To_Target_Candle
    End Enum

    ''' <summary>
    ''' Market-open mode needs a positive opening price in the quote, while every other mode needs a
    ''' positive minimum tick.
    ''' </summary>
    Friend Function SolutionCanProcess(ByVal q As Quote) As Boolean
        Select Case Candle_Selection_Type
            Case EnumCandleSelectionType.From_Market_Open
                Return q.open > 0
            Case Else
                Return q.MinTick > 0
        End Select
    End Function

End Class
