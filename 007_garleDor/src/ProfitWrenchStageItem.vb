' Models one stage of a profit-protecting stop. From a base price, a live quote and, when needed,
' an ATR value or recent candles, it decides whether the quote lies in the stage's price band and
' where the stop should sit. It also tells whether the quote has crossed that stop. IsStoppedOut
' calls GetMinimumStop, which calls GetStopPrice and then ratchets the result against the previous
' stop so the stop never loosens. ContainsPrice and the easing behaviors share the same band,
' built from basePrice plus the starting and ending offsets in Range_Unit.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts.CommonShared
Imports garleDor.Attributes

<Serializable()> Public NotInheritable Class ProfitWrenchStageItem : Inherits Abstracts.SuperBaseAbstract : Implements Interfaces.IHistoricalDataWindowSelection

    Public IsLastStage As Boolean

    ''' <summary>
    ''' Members take the implicit values 0 to 9 in order, so StageIsGreaterOrEqual compares stages
    ''' by their position in this list.
    ''' </summary>
    Public Enum EnumStages
        Stage_1
        Stage_2
        Stage_3
        Stage_4
        Stage_5
        Stage_6
        Stage_7
        Stage_8
        Stage_9
        Stage_10
    End Enum

    ''' <summary>
    ''' The numeric values are explicit and not sequential. IsTrailType matches on member names, so
    ''' renaming a member changes which behaviors count as trailing.
    ''' </summary>
    Public Enum EnumStageBehavior
        Snap_To_Price_Or_Value = 0
        Snap_To_Price_or_Value_By_Percentage = 6
        Trail_By_Dollar_Amount = 1
        Trail_By_Percentage_Amount = 2
        Trail_By_Scale = 3
        Ease_Out_To_Stop = 4
        Ease_In_To_Stop = 5
        Snap_By_ATR_Factor = 10
        Snap_To_CandleStick_Metric = 11
        Trail_CandleStick_Metric = 12
        Do_Nothing = 99
    End Enum

#Region "Setup"

    Public Sub New()
    End Sub

    Public Sub New(c As XElement)
        Load(c)
    End Sub

    ''' <summary>
    ''' Remaps Range_Type codes 1 to 5 onto EnumOperatorTypes values. Codes 4 and 5 also collapse
    ''' the band to one point by copying the starting offset into the ending offset. Any other code
    ''' leaves newValue at its default of 0, and Range_Type is overwritten with that.
    ''' </summary>
    Public Sub ConvertOldOperatorTypes()
        Dim newValue As EnumOperatorTypes
        Select Case Range_Type
            Case 1
                newValue = 6
            Case 2
                newValue = 0
            Case 3
                newValue = 2
            Case 4
                newValue = 0
                Stage_Ending_Range_Offset = Stage_Starting_Range_Offset
            Case 5
                newValue = 2
                Stage_Ending_Range_Offset = Stage_Starting_Range_Offset
        End Select
        Range_Type = newValue
    End Sub

#End Region

#Region "GUI cached Values and properties currently only using for wizard"

    Public Property Stage As EnumStages
    Public Property Stage_Behavior As EnumStageBehavior
    ''' <summary>
    ''' The meaning depends on Stage_Behavior: a dollar distance, a percentage, the fraction of the
    ''' gain kept (Trail_By_Scale), or an ATR multiple.
    ''' </summary>
    Public Property Factor As Decimal = 0.75D
    Public Property Enabled As Boolean
    Public Property Trigger_Price As EnumQuotePriceType = EnumQuotePriceType.LASTPRICE
    Public Property ATR_Minimum As Decimal
    Public Property ATR_Maximum As Decimal
    ''' <summary>
    ''' The two offsets are measured from basePrice in Range_Unit and bound the band that
    ''' ContainsPrice tests and that the ease behaviors interpolate across.
    ''' </summary>
    Public Property Stage_Starting_Range_Offset As Decimal
    Public Property Stage_Ending_Range_Offset As Decimal
    Public Property Snap_To_Offset As Decimal

    <Display(Description:="Determines how the ATR is calculated.")>
    Public Property ATR_Source_Type As Data.HistoricalDataPoint.EnumTrueRangeType = Data.HistoricalDataPoint.EnumTrueRangeType.StandardATR

    <Display(Description:="Specifies the method used to calculate the value.")>
    Public Property ATR_Average_Type As Enums.EnumMathAverageType

    Private _Selection_Size As Integer = 5
    Public Property Selection_Window_Size As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Window_Size
        Get
            Return _Selection_Size
        End Get
        Set(value As Integer)
            _Selection_Size = value
        End Set
    End Property

    Public Property Selection_Shift As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Shift

    Public Property Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval = Data.HistQuoteDataBaseRequest.EnumBarInterval.Minute_Bar

    Public Property Time_Span As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan = Data.HistQuoteDataBaseRequest.EnumBarTimeSpan.Regular_Market_Hours_Only

    <FormDisplayTrigger()>
    Public Property Range_Type As EnumOperatorTypes = EnumOperatorTypes.equal_to
    Public Property Range_Unit As Enums.EnumAmountUnit = Enums.EnumAmountUnit.Basis_Points


    Public Property Offset_Value As Single
    Public Property Offset_Unit As Enums.EnumAmountUnitAdvanced

    ''' <summary>
    ''' Counts back from the newest bar: 0 is the latest candle and 1 is the one before it.
    ''' </summary>
    Public Property Candle_Index As Integer
    Public Property Candle_Price_Source As Data.HistoricalDataPoint.EnumPricePointType

#End Region

#Region "Methods"

    Friend Function GetQuotePrice(q As Abstracts.Quote) As Decimal
        Return q.GetPriceFromPriceType(Trigger_Price)
    End Function

    ''' <summary>
    ''' Works in two passes. The first Select either sets an absolute stop x (snap behaviors) or a
    ''' distance r (trail and ease behaviors). The second places r below the current price for a
    ''' long position or above it for a short one. The candle behaviors return early. Do_Nothing
    ''' leaves x at 0, so Data is 0.
    ''' </summary>
    Friend Function GetStopPrice(e As ProfitWrenchInput, q As Abstracts.Quote, basePrice As Decimal, ExecutedOrderWasSoldSHort As Boolean, atr As Decimal) As Response.GenericResponse(Of Decimal)

        Dim sv As New Response.GenericResponse(Of Decimal)
        Dim p = GetQuotePrice(q)

        Dim s1 = basePrice + Abstracts.MarketMath.GetOffsetPrice(basePrice, Stage_Starting_Range_Offset, Range_Unit, q)
        Dim s2 = basePrice + Abstracts.MarketMath.GetOffsetPrice(basePrice, Stage_Ending_Range_Offset, Range_Unit, q)
        ' The bar settings are written onto the input before the OHLC lookup below, which receives
        ' that same input.
        e.Interval = Interval
        e.Bar_Time_Span = Time_Span

        Dim x As Decimal
        Dim r As Decimal
        Dim pct As Decimal

        Select Case Stage_Behavior
            Case EnumStageBehavior.Snap_To_Price_Or_Value
                x = basePrice + Snap_To_Offset
            Case EnumStageBehavior.Snap_To_CandleStick_Metric
                Dim dataSource = e.garleDor.Data.OHLC(e)
                If dataSource IsNot Nothing AndAlso dataSource.Data.Any Then
                    Try
                        ' With 50 bars and Candle_Index 1, this reads element 48. An index past
                        ' the data gives Nothing, so prv.Value throws, and the Catch records that
                        ' as an error.
                        Dim prv = dataSource.Data.ElementAtOrDefault((dataSource.Data.Count - 1) - Candle_Index)?.GetPricePointValue(Candle_Price_Source)
                        x = prv.Value
                        ' A zero price point is treated as unavailable rather than used as a stop.
                        If x = 0 Then
                            sv.Errors.Add("stop price can't be set right now.")
                            Return sv
                        End If
                        sv.Data = x + DataHelper.GetOffsetPriceAdvanced(x, Offset_Value, Offset_Unit, q, atr)
                    Catch ex As Exception
                        sv.Errors.Add(ex)
                    End Try
                    Return sv
                Else
                    sv.Errors.Add("Historical data is not ready or none exist to set stop price.")
                    Return sv
                End If
            ' This computes the same value as Snap_To_CandleStick_Metric. The difference is in
            ' GetMinimumStop: only the snap variant freezes its first stop, while this one is
            ' recomputed and ratcheted on each call.
            Case EnumStageBehavior.Trail_CandleStick_Metric
                Dim dataSource = e.garleDor.Data.OHLC(e)
                If dataSource IsNot Nothing AndAlso dataSource.Data.Any Then
                    Try
                        Dim prv = dataSource.Data.ElementAtOrDefault((dataSource.Data.Count - 1) - Candle_Index)?.GetPricePointValue(Candle_Price_Source)
                        x = prv.Value
                        If x = 0 Then
                            sv.Errors.Add("stop price can't be set right now.")
                            Return sv
                        End If
                        sv.Data = x + DataHelper.GetOffsetPriceAdvanced(x, Offset_Value, Offset_Unit, q, atr)
                    Catch ex As Exception
                        sv.Errors.Add(ex)
                    End Try
                    Return sv
                Else
                    sv.Errors.Add("Historical data is not ready or none exist to set stop price.")
                    Return sv
                End If
            Case EnumStageBehavior.Snap_To_Price_or_Value_By_Percentage
                x = basePrice + Abstracts.MarketMath.GetOffsetPrice(basePrice, Snap_To_Offset, Enums.EnumAmountUnit.Percentage, q)
            Case EnumStageBehavior.Trail_By_Dollar_Amount
                r = Factor
            Case EnumStageBehavior.Trail_By_Percentage_Amount
                r = Abstracts.MarketMath.GetOffsetPrice(basePrice, Factor, Enums.EnumAmountUnit.Percentage, q)
            Case EnumStageBehavior.Trail_By_Scale
                ' The distance is the gain times (1 - Factor). For basePrice 100, p 110 and Factor
                ' 0.75, r = 10 - 7.5 = 2.5, so a long stop lands at 107.5 and keeps 75% of the
                ' move.
                r = Math.Abs(basePrice - p) - Factor * Math.Abs(basePrice - p)
            Case EnumStageBehavior.Snap_By_ATR_Factor
                ' For basePrice 100, atr 2 and Factor 0.75, the stop is 101.5.
                x = basePrice + (atr * Factor)
            Case EnumStageBehavior.Ease_Out_To_Stop, EnumStageBehavior.Ease_In_To_Stop
                ' pct is how far p has travelled through the band, clamped to 0 to 1. For a long
                ' with s1 102, s2 110 and p 106, pct = 4/8 = 0.5. The short branch clamps in the
                ' opposite direction, so it expects s2 below s1.
                If Math.Abs(s1 - s2) <> 0 Then
                    If ExecutedOrderWasSoldSHort Then
                        pct = Math.Abs(s1 - Math.Max(Math.Min(s1, p), s2)) / Math.Abs(s1 - s2)
                    Else
                        pct = Math.Abs(s1 - (Math.Min(Math.Max(s1, p), s2))) / Math.Abs(s1 - s2)
                    End If
                Else
                    ' A zero-width band gives pct 0, which avoids dividing by zero.
                    pct = 0
                End If
                ' For pct 0.5, easeOutQuad gives 0.25 and easeInQuad gives 0.75. Over a band width
                ' of 8 and with p 106 on a long, the stop becomes 104 or 100.
                Select Case Stage_Behavior
                    Case EnumStageBehavior.Ease_Out_To_Stop
                        r = easeOutQuad(pct)
                    Case EnumStageBehavior.Ease_In_To_Stop
                        r = easeInQuad(pct)
                End Select
                r *= Math.Abs(s1 - s2)
        End Select

        Select Case Stage_Behavior
            Case EnumStageBehavior.Trail_By_Dollar_Amount, EnumStageBehavior.Trail_By_Percentage_Amount, EnumStageBehavior.Trail_By_Scale, EnumStageBehavior.Ease_Out_To_Stop, EnumStageBehavior.Ease_In_To_Stop
                If ExecutedOrderWasSoldSHort Then
                    x = p + r
                Else
                    x = p - r
                End If
        End Select

        sv.Data = x

        Return sv

    End Function

    ''' <summary>
    ''' Scales pct to a 0 to 100 timeline and back, so a pct between 0 and 1 yields a result between
    ''' 0 and 1.
    ''' </summary>
    Friend Function easeInQuad(CurrentPCT As Decimal) As Decimal
        Return easeInQuad(100 * CurrentPCT, 0, 100, 100) / 100
    End Function

    Friend Function easeOutQuad(CurrentPCT As Decimal) As Decimal
        Return easeOutQuad(100 * CurrentPCT, 0, 100, 100) / 100
    End Function

    ''' <summary>
    ''' Computes 2t - t², which rises quickly at first and flattens toward t = 1.
    ''' </summary>
    Friend Function easeInQuad(CurrentTime As Decimal, StartValue As Decimal, EndValue As Decimal, Duration As Decimal) As Decimal
        CurrentTime = CurrentTime / Duration
        Return -EndValue * CurrentTime * (CurrentTime - 2) + StartValue
    End Function

    ''' <summary>
    ''' Computes t², which rises slowly at first and steepest near t = 1.
    ''' </summary>
    Friend Function easeOutQuad(CurrentTime As Decimal, StartValue As Decimal, EndValue As Decimal, Duration As Decimal) As Decimal
        CurrentTime = CurrentTime / Duration
        Return EndValue * CurrentTime * CurrentTime + StartValue
    End Function

    ''' <summary>
    ''' True for the four behaviors whose names contain "Trail": the dollar, percentage, scale and
    ''' candlestick-metric trails.
    ''' </summary>
    Friend Function IsTrailType() As Boolean
        Return Stage_Behavior.ToString.Contains("Trail")
    End Function

    ''' <summary>
    ''' A Do_Nothing stage never claims a price. Otherwise the band ends are rebuilt exactly as in
    ''' GetStopPrice and passed with s2 before s1.
    ''' </summary>
    Friend Function ContainsPrice(q As Abstracts.Quote, basePrice As Decimal) As Boolean
        If Stage_Behavior = EnumStageBehavior.Do_Nothing Then
            Return False
        Else
            Dim p = GetQuotePrice(q)
            Dim s1 = basePrice + Abstracts.MarketMath.GetOffsetPrice(basePrice, Stage_Starting_Range_Offset, Range_Unit, q)
            Dim s2 = basePrice + Abstracts.MarketMath.GetOffsetPrice(basePrice, Stage_Ending_Range_Offset, Range_Unit, q)

            Return CompareValues(p, Range_Type, s2, s1)
        End If
    End Function

    Friend Function StageIsGreaterOrEqual(e As EnumStages) As Boolean
        Return Stage >= e
    End Function

    ''' <summary>
    ''' Any error, including a disabled stage or missing candle data, reports not stopped. A zero
    ''' stop with a positive basePrice is treated as no stop rather than a stop at 0.
    ''' </summary>
    Friend Function IsStoppedOut(e As ProfitWrenchInput, q As Abstracts.Quote, basePrice As Decimal, ExecutedOrderWasSoldSHort As Boolean, LastStop As Decimal, StopWasSetPreviously As Boolean, atr As Decimal) As Boolean
        Dim p = GetQuotePrice(q)
        Dim sv = GetMinimumStop(e, q, basePrice, ExecutedOrderWasSoldSHort, LastStop, StopWasSetPreviously, atr)

        If sv.Errors.Any Then
            Return False
        End If

        Dim s = sv.Data

        If s = 0 AndAlso basePrice > 0 Then Return False

        If ExecutedOrderWasSoldSHort Then
            Return p >= s
        Else
            Return p <= s
        End If

    End Function

    ''' <summary>
    ''' A disabled stage returns an error without computing anything. The candlestick snap stage
    ''' keeps LastStop once a stop exists, so later candles cannot move it.
    ''' </summary>
    Friend Function GetMinimumStop(e As ProfitWrenchInput, q As Abstracts.Quote, basePrice As Decimal, ExecutedOrderWasSoldSHort As Boolean, LastStop As Decimal, StopWasSetPreviously As Boolean, atr As Decimal) As Response.GenericResponse(Of Decimal)

        Dim sv As New Response.GenericResponse(Of Decimal)

        If Enabled Then
            If StopWasSetPreviously AndAlso IsCandleStickStage() Then
                'save the stop also as ensure a new stop doesn't reset a stage
                sv.Data = LastStop
                Return sv
            Else
                sv = GetStopPrice(e, q, basePrice, ExecutedOrderWasSoldSHort, atr)
            End If
        Else
            sv.Errors.Add("Stage not enabled")
            Return sv
        End If

        ' The stop only tightens: a long keeps the higher of the new stop and LastStop, and a
        ' short keeps the lower. A short whose new stop is 0 keeps LastStop, since taking the
        ' minimum with 0 would wipe the stop.
        If StopWasSetPreviously Then
            Dim s = sv.Data
            If ExecutedOrderWasSoldSHort Then
                If s = 0 Then s = LastStop Else s = Math.Min(s, LastStop)
            Else
                s = Math.Max(s, LastStop)
            End If
            sv.Data = s
        End If

        Return sv

    End Function

    Private Function IsCandleStickStage() As Boolean
        Return Stage_Behavior = EnumStageBehavior.Snap_To_CandleStick_Metric
    End Function

    ''' <summary>
    ''' GetStopPrice uses atr directly only in the Snap_By_ATR_Factor branch, so this reports that
    ''' behavior alone.
    ''' </summary>
    Friend Function RequiresATR() As Boolean
        Return Stage_Behavior = EnumStageBehavior.Snap_By_ATR_Factor
    End Function

#End Region

End Class
