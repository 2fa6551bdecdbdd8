Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts

#Region "Price forecasting"
''' <summary>
''' Input model for price forecasting. It chooses which candle-to-candle moves form the distribution
''' and how far from its centre the current move must fall.
''' </summary>
<System.Serializable>
Public NotInheritable Class Price_ForecastingInput
    Inherits LocalSignalInputBase
    Implements Interfaces.IGenerateDataFormDisplayRules
    Implements Interfaces.IHistoricalDataWindowSelection

    Public Sub New()
        MyBase.New()
    End Sub

    <Display(Description:="Specifies the type of signal to emit when ATR metrics are met")>
    Public Property Signals As Addin.SignalOutputItem.EnumSignalType = Addin.SignalOutputItem.EnumSignalType.Override

    ''' <summary>
    '''  Specifies ending position of historical candle selection. This value also denotes
    '''  the offset below which calculation will fail if values less or equal to zero and not failed.
    ''' </summary>
    <Attributes.FormSeparator("Data Source Sizing & Selection")>
    <Display(Description:="Specifies ending position of historical candle selection. Zero denotes select all candles.")>
    Public Property Selection_Window_Size() As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Window_Size
        Get
            Return _Selection_Size
        End Get
        Set(ByVal value As Integer) 'Let value equals the size of data that we will focus the data on. 
            ' Negative sizes are clamped to zero, so Selection_Window_Size + Selection_Shift in
            ' GetData is never negative.
            If (value < 0) Then
                value = 0
            End If
            ' Never change anything here.
            _Selection_Size = value
        End Set
    End Property
    Private _Selection_Size As Integer

    Public Property Selection_Shift() As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Shift
        Get
            Return _Selection_Shift
        End Get
        Set(ByVal value As Integer) 'Let value equals the size of data that we will focus the data on. 
            ' The shift is clamped to zero the same way, keeping the start index in GetData at
            ' zero or above.
            If (value < 0) Then
                value = 0
            End If
            ' Never change anything here.
            _Selection_Shift = value
        End Set
    End Property
    Private _Selection_Shift As Integer


#Region "Calculate average."

    ''' <summary>
    ''' Specifies the method used to calculate the central value.
    ''' </summary>
    <Display(Description:="Specifies the method used to calculate the central value.")>
    <Attributes.FormSeparator("Observation Methods")>
    Public Property Average_Type As Enums.EnumMathAverageType = Enums.EnumMathAverageType.Median

#End Region

    ''' <summary>
    ''' Specifies the type of candle to use as the 'From point'.
    ''' </summary>
    <Attributes.FormSeparator()>
    <Display(Description:="Specifies the type of candle to use as the 'From point'.")>
    Public Property From_Point_Type As DataHelper.BullBearBehavior3OptionAny

    ''' <summary>
    ''' Specifies the type of value to extract from the 'From point'.
    ''' </summary>
    <Display(Description:="Specifies the type of value to extract from the 'From point'.")>
    Public Property From_Point_Value_Source As Data.HistoricalDataPoint.EnumPricePointType = Data.HistoricalDataPoint.EnumPricePointType.Open

    ''' <summary>
    ''' Specifies the type of candle to use as the 'To point'.
    ''' </summary>
    <Display(Description:="Specifies the type of candle to use as the 'To point'.")>
    <Attributes.FormSeparator()>
    Public Property To_Point_Type As DataHelper.BullBearBehavior3OptionAny

    ''' <summary>
    ''' Specifies the type of value to extract from the 'To point'.
    ''' </summary>
    <Display(Description:="Specifies the type of value to extract from the 'To point'.")>
    Public Property To_Point_Value_Source As Data.HistoricalDataPoint.EnumPricePointType = Data.HistoricalDataPoint.EnumPricePointType.Close

    ''' <summary>
    ''' Specifies the central observation value to be used in comparison with the current calc against the offest values.
    ''' </summary>
    <Display(Description:="Operator used to compare singular or upper and lower ranges.")>
    <Attributes.FormDisplayTrigger()>
    <Attributes.FormSeparator("Trigger")>
    Public Property Central_Value_Target As CommonShared.EnumOperatorTypes = CommonShared.EnumOperatorTypes.GreaterThanOrEqualTo Or CommonShared.EnumOperatorTypes.LessThanOrEqualTo


    ''' <summary>
    ''' Specifies the offset to apply to the central value before the upper bound.
    ''' </summary>
    <Display(Description:="Specifies the amount to multiply the central value by. -1 equals the lowest value from the central value. +1 equals the highest value from the central value. All decimals are valid.")>
    Public Property Central_Value_1_Offset As Decimal

    ''' <summary>
    ''' Specifies the offset to apply to the central value before the lower bound.
    ''' </summary>
    <Display(Description:="Specifies the amount to multiply the central value by. -1 equals the lowest value from the central value. +1 equals the highest value from the central value. All decimals are valid.")>
    Public Property Central_Value_2_Offset As Decimal


    ''' <summary>
    ''' Specifies the current value used in calculation with previous value to compare against the central value + offset multiple.
    ''' </summary>
    <Display(Description:="Specifies the current value used in calculation with previous value to compare against the central value + offset multiple.")>
    Public Property Current_Candle_Value As Data.HistoricalDataPoint.EnumPricePointType = Data.HistoricalDataPoint.EnumPricePointType.Open

    ''' <summary>
    ''' Specifies the previous value used in calculation with current value to compare against the central value + offset multiple.
    ''' </summary>
    <Display(Description:="Specifies the previous value used in calculation with current value to compare against the central value + offset multiple.")>
    Public Property Previous_Candle_Value As Data.HistoricalDataPoint.EnumPricePointType = Data.HistoricalDataPoint.EnumPricePointType.Open


    ''' <summary>
    ''' Only Central_Value_Target drives visibility. Central_Value_2_Offset is shown only when the
    ''' operator needs a second bound.
    ''' </summary>
    Public Function GetDataFormDisplayRules(ByVal PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules

        Dim l As New List(Of String)
        Dim Rule As New Rules.DataFormDisplayRule
        Dim MyList As New List(Of String)

        Select Case PropertyName
            Case NameOf(Central_Value_Target)
                MyList.Add(NameOf(Central_Value_2_Offset))

                If CommonShared.RequiresSecondValue(Central_Value_Target) Then
                    Rule.ShowProperties.AddRange(MyList)
                Else
                    Rule.HideProperties.AddRange(MyList)
                End If
        End Select

        Return Rule
    End Function

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' The subtitle lists settings under the letters a to j. Central_Value_2_Offset and the
            ' current and previous value sources are not included.
            Dim output As String = Symbol & String.Format(" a({0}) b({1}) c({2})  d({3})  e({4}) f({5}) g({6}) h({7}) i({8}) j({9}) ",
                            DataHelper.EnumToTitle(Signals),
                            Selection_Window_Size,
                            Selection_Shift,
                            DataHelper.EnumToTitle(Average_Type),
                            DataHelper.EnumToTitle(From_Point_Type),
                            DataHelper.EnumToTitle(From_Point_Value_Source),
                            DataHelper.EnumToTitle(To_Point_Type),
                            DataHelper.EnumToTitle(To_Point_Value_Source),
                            DataHelper.EnumToTitle(Central_Value_Target),
                            Central_Value_1_Offset
                            ).Trim()

            Return output
        End Get
    End Property

    ''' <summary>
    ''' Successfully complete all request by claiming the request 
    ''' is safe
    ''' </summary>
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function
End Class

''' <summary>
''' Builds a distribution of moves inside each candle's selection, then flags the candle when its
''' change from the previous candle passes the test against bounds set around that distribution's
''' centre.
''' </summary>
<System.Serializable>
Public NotInheritable Class Price_Forecasting
    Inherits LocalSignalBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Return New Addin.AddinClassInfo With {
                .Title = "[i] Price Forecasting",
                .Description = "Forecast prices based on previous candle comparatives triggered by statistical offsets.",
                .UniqueGUID = "2C61D847-A154-4CE7-8A94-E3C55340CCBE",
                .AddinType = Addin.AddinClassInfo.EnumAddinType.Signal_Addin,
                .Released = New Date(2016, 7, 4),
                .QuickInfoURL = "http://help.example/Manual/Strategies/Strategy_Reference/Signals/20_Price_Forecasting.htm"
            }
        End Get
    End Property

    ''' <summary>
    ''' Determine price statistics at the lower and upper point of the distribution, then compare
    ''' current and previous last price, then trigger the signal dependent upon target value comparison.
    ''' </summary>
    Public Function GetData(ByVal e As Price_ForecastingInput) As Addin.SignalOutput

        Dim result As New Addin.SignalOutput

        If Not e.IsValid Then
            result.Errors.Clear()
            If e.Symbol = Nothing Then result.Errors.Add("Please add symbol")
            result.Errors.Add(e.Errors)
            If Not result.Errors.HasErrors Then result.Errors.Add("Check input")
            Return result
        End If


        Dim ODHL = e.garleDor.Data.OHLC(e)

        ' Validate input selection for sufficient data.
        If ODHL.Data.Count >= e.Selection_Window_Size + e.Selection_Shift Then

            Dim MaxIndex As Integer = ODHL.Data.Count - 1
            ' The first candle evaluated is at index window + shift - 1. For example, 10 and 2
            ' start at index 11, and Math.Max keeps the start at 0 when both are zero.
            Dim Offset As Integer = Math.Max(e.Selection_Window_Size + e.Selection_Shift - 1, 0)
            Dim hint = e.RequestHint

            ' Operate on each item in the array .
            For i As Integer = Offset To MaxIndex


                Dim selection = DataHelper.GetSelectionData(e, ODHL, i)
                ' The i - 1 >= 0 check guarantees that Previous_Candle exists when the loop starts
                ' at index 0.
                If ((Not selection Is Nothing) AndAlso (selection.Count > 0) AndAlso ((i - 1) >= 0)) Then

                    ' Get candles
                    Dim Current_Candle = ODHL.Data(i)
                    Dim Previous_Candle = ODHL.Data(i - 1)

                    ' Get offset
                    Dim AvailableMoves = FilterSelection(e, selection)

                    ' An empty move list skips this candle with no signal. That happens when the
                    ' selection has fewer than two candles or no adjacent pair matches the From
                    ' and To candle types.
                    If AvailableMoves.Count > 0 Then

                        ' Determine statistics from delta movement
                        Dim Center_Point As Decimal = DataHelper.CalcAverage(AvailableMoves.Select(Function(n) Convert.ToDouble(n)).ToList, e.Average_Type)
                        ' The centre is averaged as Double per Average_Type and stored back as
                        ' Decimal. The maximum move sets the spread used for the upper bound.
                        Dim _Max_Point As Decimal = AvailableMoves.Max
                        Dim _Min_Point As Decimal = AvailableMoves.Min

                        Dim _Current_Value As Decimal = Current_Candle.GetPricePointValue(e.Current_Candle_Value)
                        Dim _Previous_Value As Decimal = Previous_Candle.GetPricePointValue(e.Previous_Candle_Value)

                        ' Example: a current open of 101.50 and a previous open of 101.20 give
                        ' 0.30, in the same price units as the moves.
                        Dim _Current_Delta As Decimal = _Current_Value - _Previous_Value

                        ' The offsets are ordered so the larger one always feeds the upper bound,
                        ' whichever field it was entered in.
                        Dim _Upper As Decimal = Math.Max(e.Central_Value_1_Offset, e.Central_Value_2_Offset)
                        Dim _Lower As Decimal = Math.Min(e.Central_Value_1_Offset, e.Central_Value_2_Offset)

                        ' Math.Abs keeps the upper bound at or above the centre for any offset
                        ' sign. Example: centre 0.10, max 0.50 and offset 1 give 0.10 + 0.40 =
                        ' 0.50, while offset 1.5 gives 0.70.
                        _Upper = Center_Point + Math.Abs((Center_Point - _Max_Point) * _Upper)
                        _Lower = Center_Point - Math.Abs((Center_Point - _Min_Point) * _Lower)


                        ' The upper bound goes in the first value slot and the lower bound in the
                        ' second, matching the Value_1 upper and Value_2 lower order of the other
                        ' signal.
                        If CommonShared.CompareValues(_Current_Delta, e.Central_Value_Target, _Upper, _Lower) Then
                            result.Data.Add(New Addin.SignalOutputItem(ODHL.Data(i), e.Signals))
                        End If

                    End If

                End If

            Next

            Process(result, e)

        Else
            result.Errors.Add("Data not ready!")
        End If

        Return result

    End Function

    ''' <summary>
    ''' Returns one price change per adjacent pair in Chain whose earlier candle matches
    ''' From_Point_Type and whose later candle matches To_Point_Type. N candles give at most N - 1
    ''' moves, and fewer than two give an empty list.
    ''' </summary>
    Private Function FilterSelection(
                                    ByVal MyInput As Price_ForecastingInput,
                                    ByVal Chain As List(Of Data.HistoricalDataPoint)
                                    ) As List(Of Decimal)

        Dim result As New List(Of Decimal)

        For idx As Integer = 1 To Chain.Count - 1

            Dim previous = Chain(idx - 1)
            Dim current = Chain(idx)

            ' A Nothing entry drops only the pairs it belongs to, not the whole chain.
            If ((Not previous Is Nothing) AndAlso (Not current Is Nothing)) Then
                Dim fromBool As Boolean
                ' A value outside the three cases leaves fromBool at its default of False, so the
                ' pair is dropped.
                Select Case MyInput.From_Point_Type
                    Case DataHelper.BullBearBehavior3OptionAny.Bearish
                        fromBool = previous.IsBearish
                    Case DataHelper.BullBearBehavior3OptionAny.Bullish
                        fromBool = previous.IsBullish
                    Case DataHelper.BullBearBehavior3OptionAny.Either
                        fromBool = True
                End Select

                If fromBool Then

                    Dim toBool As Boolean
                    ' A value outside the three cases leaves toBool False, so the pair is dropped.
                    Select Case MyInput.To_Point_Type
                        Case DataHelper.BullBearBehavior3OptionAny.Bearish
                            toBool = current.IsBearish
                        Case DataHelper.BullBearBehavior3OptionAny.Bullish
                            toBool = current.IsBullish
                        Case DataHelper.BullBearBehavior3OptionAny.Either
                            toBool = True
                    End Select

                    If toBool Then
                        ' With the default Open and Close sources, a previous open of 100.00 and a
                        ' current close of 100.40 add 0.40.
                        result.Add(
                            (current.GetPricePointValue(MyInput.To_Point_Value_Source) -
                            previous.GetPricePointValue(MyInput.From_Point_Value_Source))
                            )
                    End If
                End If
            End If
        Next

        Return result

    End Function


End Class

#End Region
