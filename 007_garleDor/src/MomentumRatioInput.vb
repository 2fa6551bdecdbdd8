' Holds the settings of a momentum-ratio signal and turns one or two candles into a
' MomentumResponse. GetMomentumComplete calls GetMomentum, which picks a formula by
' Calculation_Method, then passes the result to GetWeightedProjectedBySelectionIndex, which scales
' it by the candle's place in the selection window. GetDataFormDisplayRules reads the current
' property values to decide which dependent fields the settings form shows or hides.
' Bullish_Value_1 and Bullish_To_Bearish_Ratio share one backing field, and all four threshold
' setters clamp their input before storing it.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Attributes
Imports garleDor.Data

<Serializable> _
Public NotInheritable Class MomentumRatioInput
    Inherits LocalSignalInputBase
    Implements garleDor.Interfaces.IHistoricalDataWindowSelectionWithAllRequiredOption
    Implements Interfaces.IGenerateDataFormDisplayRules

    ''' <summary>
    ''' The numeric values, not the declaration order, identify each option: Current_Candle_Color is
    ''' 4 and Current_Minus_Previous_Body_Size is 5.
    ''' </summary>
    Public Enum EnumMomemtumCalculationType As Integer
        Compare_Current_and_Previous_Closing_Prices = 0
        Current_Minus_Previous_Closing_Prices_Plus_Wicks_and_Tails = 1
        Current_Candle_Closing_Prices_Plus_Wicks_and_Tails = 2
        Current_Candle_Body_Size = 3
        Current_Minus_Previous_Body_Size = 5
        Current_Candle_Color = 4
        Compare_Current_and_Previous_Metrics = 6
    End Enum

    Public Enum EnumMomentumRatioWeighting As Integer
        Equal_Weighted = 0
        Factor_Based = 1
    End Enum

    ''' <summary>
    ''' Answers for the one property named in PropertyName, using that property's current value.
    ''' Names not matched by the Select still get the two metric toggles added below.
    ''' </summary>
    Public Function GetDataFormDisplayRules(ByVal PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim Rule As New Rules.DataFormDisplayRule
        Dim MemberNames As New List(Of String)
        Dim RelatedMemberNames As New List(Of String)

        Select Case PropertyName

            Case NameOf(Weighting)

                RelatedMemberNames.AddRange({NameOf(Current_Candle_Weighting_Factor), NameOf(Far_Candle_Weighting_Factor)})

                Select Case Weighting
                    Case EnumMomentumRatioWeighting.Equal_Weighted
                        ' With Equal_Weighted the near and far factors have no effect in
                        ' GetWeightedProjectedBySelectionIndex, so they are hidden.
                        Rule.HideProperties.AddRange(RelatedMemberNames)
                    Case EnumMomentumRatioWeighting.Factor_Based
                        Rule.ShowProperties.AddRange(RelatedMemberNames)
                End Select

            Case NameOf(Calculation_Method)

                RelatedMemberNames.AddRange({NameOf(Wick_Factor), NameOf(Tail_Factor), NameOf(Body_Factor)})

                Select Case Calculation_Method
                    ' Only these two methods go through GetMomentumPerCandle, which is the only
                    ' place the wick, tail and body factors are read. Current_Candle_Body_Size
                    ' does not use Body_Factor.
                    Case EnumMomemtumCalculationType.Current_Candle_Closing_Prices_Plus_Wicks_and_Tails, EnumMomemtumCalculationType.Current_Minus_Previous_Closing_Prices_Plus_Wicks_and_Tails
                        Rule.ShowProperties.AddRange(RelatedMemberNames)
                    Case Else
                        Rule.HideProperties.AddRange(RelatedMemberNames)
                End Select

            Case NameOf(Bearish_Operator)

                RelatedMemberNames.AddRange({NameOf(Bearish_Value_2)})
                ' The second bound is shown only when CommonShared.RequiresSecondValue says the
                ' chosen operator needs one.
                If (CommonShared.RequiresSecondValue(Bearish_Operator)) Then
                    Rule.ShowProperties.AddRange(RelatedMemberNames)
                Else
                    Rule.HideProperties.AddRange(RelatedMemberNames)
                End If

            Case NameOf(Bullish_Operator)

                RelatedMemberNames.AddRange({NameOf(Bullish_Value_2)})
                If (CommonShared.RequiresSecondValue(Bullish_Operator)) Then
                    Rule.ShowProperties.AddRange(RelatedMemberNames)
                Else
                    Rule.HideProperties.AddRange(RelatedMemberNames)
                End If

        End Select

        ' Runs for every PropertyName, outside the Select. Both metric pickers are toggled on only
        ' when Calculation_Method is Compare_Current_and_Previous_Metrics, the only branch of
        ' GetMomentum that reads them.
        Rule.AddToogleType(NameOf(Current_Candle_Metric), Calculation_Method = EnumMomemtumCalculationType.Compare_Current_and_Previous_Metrics)
        Rule.AddToogleType(NameOf(Previous_Candle_Metric), Calculation_Method = EnumMomemtumCalculationType.Compare_Current_and_Previous_Metrics)

        Return Rule

    End Function

    <Display(Description:="Determines how the momentum of each candle is calculated.Options using wicks and tails treat bottom tails as bullish and top wicks as bearish.")> _
    <FormSeparator("Calculation & Factor")> _
    <FormDisplayTrigger()> _
    Public Property Calculation_Method As EnumMomemtumCalculationType

    ''' <summary>
    ''' Read only by the Compare_Current_and_Previous_Metrics branch, together with
    ''' Previous_Candle_Metric.
    ''' </summary>
    Public Property Current_Candle_Metric As HistoricalDataPoint.EnumPricePointType
    Public Property Previous_Candle_Metric As HistoricalDataPoint.EnumPricePointType

    ''' <summary>
    ''' In GetMomentumPerCandle the top wick counts against momentum, so a larger factor makes wicks
    ''' more bearish. The default of 1 leaves each part unscaled.
    ''' </summary>
    <Display(Description:="Factor applied to candle top tail ( Wick ). This factor can increase or decrease the value of the candle Wick.")> _
    Public Property Wick_Factor As Decimal = 1
    <Display(Description:="Factor applied to candle body size. This factor can increase or decrease the value of the candle body.")> _
    Public Property Body_Factor As Decimal = 1
    <Display(Description:="Factor applied to candle bottom tail. This factor can increase or decrease the value of the candle Tail.")> _
    Public Property Tail_Factor As Decimal = 1

    <FormSeparator("Selection & Weighting")> _
    <FormDisplayTrigger()> _
    <Display(Description:="Determines how the momentum of each candle is weighted.")> _
    Public Property Weighting As EnumMomentumRatioWeighting = EnumMomentumRatioWeighting.Equal_Weighted

    <Display(Name:="Near Candle Factor", Description:="Factor of nearest or current candle in the selected range.")> _
    Public Property Current_Candle_Weighting_Factor As Decimal = 1
    <Display(Name:="Far Candle Factor", Description:="Factor of farthest candle in the selected range.")> _
    Public Property Far_Candle_Weighting_Factor As Decimal = 0

    <Display(Description:="If true is specified, the signal will work once there are at least enough candles to look back for calculation. If false is specified, the look back value becomes a maximum range of candles to calculate.")> _
    Public Property Selection_Window_All_Candles_Required As Boolean = False Implements garleDor.Interfaces.IHistoricalDataWindowSelectionWithAllRequiredOption.Selection_Window_All_Candles_Required
    ''' <summary>
    ''' UsesLookBack reports True only when this is above zero.
    ''' </summary>
    Public Property Selection_Window_Size As Integer Implements garleDor.Interfaces.IHistoricalDataWindowSelection.Selection_Window_Size
    <Display(Name:="Selection Shift", Description:="Specifies the amount to shift the candle selection in the past from the current candle.")> _
    Public Property Selection_Shift As Integer Implements garleDor.Interfaces.IHistoricalDataWindowSelection.Selection_Shift

    <FormSeparator("Bullish Conditions")> _
    <FormDisplayTrigger()> _
    Public Property Bullish_Operator As CommonShared.EnumOperatorTypes = CommonShared.EnumOperatorTypes.Greater_Than_Value_1

    ''' <summary>
    ''' Shared by Bullish_Value_1 and Bullish_To_Bearish_Ratio, so setting either changes both.
    ''' SubTitle also reads it directly.
    ''' </summary>
    Private _Bullish_Value_1 As Decimal = 0.6D
    Private _Bullish_Value_2 As Decimal = 0.1D

    <Display(Description:="Ratio of bullish candles. Setting of .75 would represent 75% bullishness.")> _
    Public Property Bullish_Value_1 As Decimal
        Set(value As Decimal)
            ' Goes through Bullish_To_Bearish_Ratio rather than the field, so the value is clamped
            ' a second time to the 0 to 1 range.
            value = DataHelper.GetValid_1_to_0_Range(value)
            Bullish_To_Bearish_Ratio = value
        End Set
        Get
            Return Bullish_To_Bearish_Ratio
        End Get
    End Property
    Public Property Bullish_Value_2 As Decimal
        Set(value As Decimal)
            value = DataHelper.GetValid_1_to_0_Range(value)
            _Bullish_Value_2 = value
        End Set
        Get
            Return _Bullish_Value_2
        End Get
    End Property

    <FormSeparator("Bearish Conditions")> _
    <FormDisplayTrigger()> _
    Public Property Bearish_Operator As CommonShared.EnumOperatorTypes = CommonShared.EnumOperatorTypes.Greater_Than_Value_1

    Private _Bearish_Value_1 As Decimal = 0.6D
    Private _Bearish_Value_2 As Decimal = 0.1D

    <Display(Description:="Ratio of bearish candles. Setting of .45 would represent 45% bearishness.")> _
    Public Property Bearish_Value_1 As Decimal
        Set(value As Decimal)
            value = DataHelper.GetValid_1_to_0_Range(value)
            _Bearish_Value_1 = value
        End Set
        Get
            Return _Bearish_Value_1
        End Get
    End Property
    Public Property Bearish_Value_2 As Decimal
        Set(value As Decimal)
            value = DataHelper.GetValid_1_to_0_Range(value)
            _Bearish_Value_2 = value
        End Set
        Get
            Return _Bearish_Value_2
        End Get
    End Property

    ''' <summary>
    ''' Kept off the form by HideFormMember, but its Display name lets it stand for Bullish_Value_1
    ''' under that name.
    ''' </summary>
    <Display(Name:="Bullish_Value_1", Description:="A number between 0 and 1 then represents the target percentage of bullish to bearish momentum. A value of .5 means when candles' momentum is greater than 50% signal buy else signal sell.")> _
    <HideFormMember()> _
    Public Property Bullish_To_Bearish_Ratio As Decimal
        Set(value As Decimal)
            ' Clamps rather than rejects. For example, 1.3 is stored as 1 and -0.2 is stored as 0.
            If value > 1 Then value = 1
            If value < 0 Then value = 0
            _Bullish_Value_1 = value
        End Set
        Get
            Return _Bullish_Value_1
        End Get
    End Property

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' Symbol is joined into the format text before the values fill it. For example, Symbol
            ' "ABC", ratio 0.6, window 10 and False give "ABC r(0.6) l(10) u(False) " under a
            ' culture that uses a dot as the decimal separator.
            Return String.Format(Symbol & " r({0}) l({1}) u({2}) ", _Bullish_Value_1, Selection_Window_Size, Selection_Window_All_Candles_Required)
        End Get
    End Property

    Public Overrides Function UsesLookBack() As Boolean

        Return Selection_Window_Size > 0

    End Function

    ''' <summary>
    ''' The weight moves linearly from Far_Candle_Weighting_Factor at index 0 toward
    ''' Current_Candle_Weighting_Factor as the index nears TotalSelectedCandles. For example, with
    ''' near 1, far 0 and 4 candles, the step is 0.25, so index 0 gets 0 and index 3 gets 0.75. A
    ''' TotalSelectedCandles of 0 throws DivideByZeroException, and nothing here catches it.
    ''' </summary>
    Private Function GetWeightedProjectedBySelectionIndex(ByVal Response As MomentumResponse, ByVal TotalSelectedCandles As Integer, ByVal IndexOfSelectedCandles As Integer) As MomentumResponse

        Select Case Weighting

            Case EnumMomentumRatioWeighting.Factor_Based
                Dim dFactor As Decimal = (Current_Candle_Weighting_Factor - Far_Candle_Weighting_Factor) / TotalSelectedCandles
                Return Response.ApplyWeighting(Far_Candle_Weighting_Factor + dFactor * IndexOfSelectedCandles)
            Case Else
                Return Response
        End Select

    End Function

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Adds three signed parts to the response: the top wick as negative, the body as Close minus
    ''' Open, and the bottom tail as positive, each times its factor. For example, Open 10, Close
    ''' 12, top wick 1, bottom tail 0.5 and all factors 1 add -1, 2 and 0.5.
    ''' </summary>
    Public Function GetMomentumPerCandle(ByVal p As HistoricalDataPoint) As MomentumResponse

        Dim m As New MomentumResponse

        m.AddMomentum(p.TopTail * -1 * Wick_Factor)
        m.AddMomentum((p.Close - p.Open) * Body_Factor)
        m.AddMomentum(p.BottomTail * Tail_Factor)

        Return m

    End Function

    ''' <summary>
    ''' The formula comes from Calculation_Method. The weighting applies only under Factor_Based,
    ''' and the response is returned unchanged otherwise.
    ''' </summary>
    Public Function GetMomentumComplete( _
        ByVal Current As HistoricalDataPoint, _
        ByVal Previous As HistoricalDataPoint, _
        ByVal TotalSelectedCandles As Integer, _
        ByVal IndexOfSelectedCandles As Integer) _
    As MomentumResponse

        Dim m As MomentumResponse = GetMomentum(Current, Previous)
        Return GetWeightedProjectedBySelectionIndex(m, TotalSelectedCandles, IndexOfSelectedCandles)

    End Function

    Public Function GetMomentum( _
        ByVal Current As HistoricalDataPoint, _
        ByVal Previous As HistoricalDataPoint _
        ) _
    As MomentumResponse

        Return GetMomentum(Current, Previous, Calculation_Method)

    End Function

    ''' <summary>
    ''' Any exception inside the Select is swallowed, and an enum value with no branch falls
    ''' through. Both end in the empty MomentumResponse below. A missing Previous for a two-candle
    ''' method ends the same way.
    ''' </summary>
    Public Function GetMomentum( _
        ByVal Current As HistoricalDataPoint, _
        ByVal Previous As HistoricalDataPoint, _
        ByVal t As EnumMomemtumCalculationType _
        ) _
    As MomentumResponse
        Try
            Select Case t

                Case EnumMomemtumCalculationType.Compare_Current_and_Previous_Closing_Prices
                    Return MomentumResponse.FromValue(Current.Close - Previous.Close)

                Case EnumMomemtumCalculationType.Current_Minus_Previous_Closing_Prices_Plus_Wicks_and_Tails
                    ' Takes the wick-and-tail momentum of the current candle, subtracts the
                    ' previous candle's, then adds the change in closing price.
                    Return GetMomentumPerCandle(Current).Subtract(GetMomentumPerCandle(Previous)).AddMomentum(Current.Close - Previous.Close)

                Case EnumMomemtumCalculationType.Current_Candle_Closing_Prices_Plus_Wicks_and_Tails
                    Return GetMomentumPerCandle(Current)

                Case EnumMomemtumCalculationType.Current_Candle_Body_Size
                    ' The colour result carries only the direction. ApplyWeighting with BodySize
                    ' then gives it the candle's body size.
                    Return GetMomentum(Current, Previous, EnumMomemtumCalculationType.Current_Candle_Color).ApplyWeighting(Current.BodySize)

                Case EnumMomemtumCalculationType.Current_Minus_Previous_Body_Size
                    ' Nothing is passed as Previous here because the body-size and colour branches
                    ' read only Current.
                    Return GetMomentum(Current, Nothing, EnumMomemtumCalculationType.Current_Candle_Body_Size).Subtract(GetMomentum(Previous, Nothing, EnumMomemtumCalculationType.Current_Candle_Body_Size))

                Case EnumMomemtumCalculationType.Compare_Current_and_Previous_Metrics
                    ' Each candle's value comes from its own chosen metric, converted with CDec
                    ' before subtracting, so the two metrics can differ.
                    Return MomentumResponse.FromValue(CDec(Current.GetPricePointValue(Current_Candle_Metric)) - CDec(Previous.GetPricePointValue(Previous_Candle_Metric)))

                Case EnumMomemtumCalculationType.Current_Candle_Color
                    Return New MomentumResponse(Current.IsBullish)

            End Select

        Catch ex As Exception

        End Try
        ' This is the fallback result for failed or unmatched calculations.
        Return New MomentumResponse

    End Function

    Public Function Requires2CandlesMinimum() As Boolean

        Return Requires2CandlesMinimum(Calculation_Method)

    End Function

    ''' <summary>
    ''' Returns False only for the three methods whose branches in GetMomentum read just Current.
    ''' Every other method subtracts from or compares with Previous.
    ''' </summary>
    Public Function Requires2CandlesMinimum(ByVal t As EnumMomemtumCalculationType) As Boolean
        Select Case t
            Case EnumMomemtumCalculationType.Current_Candle_Closing_Prices_Plus_Wicks_and_Tails : Return False
            Case EnumMomemtumCalculationType.Current_Candle_Body_Size : Return False
            Case EnumMomemtumCalculationType.Current_Candle_Color : Return False
            Case Else : Return True
        End Select
    End Function

End Class
