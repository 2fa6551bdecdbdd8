' Rate_Of_Change_AdvancedInput holds the settings for a rate-of-change signal, and
' Rate_Of_Change_Advanced.GetData turns them into signal items. GetData loads OHLC data for the
' input and walks each candle from the first index with a full selection window. For each candle
' it computes true-range values over that window, averages them and converts the average into the
' chosen rate unit. It emits an item for each candle whose rate passes the operator test against
' Value_1 and Value_2, then hands the result to Process. GetDataFormDisplayRules shows or hides
' dependent form fields when the operator or true-range type changes.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts

#Region "Rate of change"
<System.Serializable>
Public NotInheritable Class Rate_Of_Change_AdvancedInput
    Inherits LocalSignalInputBase
    Implements Interfaces.IGenerateDataFormDisplayRules
    Implements Interfaces.IHistoricalDataWindowSelection

    Public Sub New()
        MyBase.New()
    End Sub

    <Display(Description:="Specifies the type of signal to emit when metrics are met")>
    Public Property Signals As Addin.SignalOutputItem.EnumSignalType = Addin.SignalOutputItem.EnumSignalType.Override

    <Attributes.FormSeparator("ATR Selection")>
    <Display(Description:="Determines how the ATR is calculated.")>
    <Attributes.FormDisplayTrigger>
    Public Property True_Range_Type As Data.HistoricalDataPoint.EnumTrueRangeType = Data.HistoricalDataPoint.EnumTrueRangeType.ClosingPrice

    <Display(Description:="Include current candle when calculating ATR. Suggested value is false as including an incomplete candle would skew ATR calculation.")>
    Public Property Include_Current_Candle As Boolean

    <Display(Description:="Specifies the method used to calculate the value.")>
    Public Property AverageType As Enums.EnumMathAverageType

    ''' <summary>
    ''' Uses the selection window to specify the amount of data to use for the ATR average.  
    ''' This value also signifies the offset below which calculation will fail 
    ''' </summary>
    <Display(Description:="Specifies ending position of historical candle selection. Zero denotes select all candles to calculate ATR.")>
    Public Property Selection_Window_Size() As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Window_Size
        Get
            Return _Selection_Size
        End Get
        Set(ByVal value As Integer) 'Let value equals the size of data that we will focus the data on. 
            ' Negative sizes are clamped to zero, which the description treats as selecting all
            ' candles; the clamp also keeps the starting index in GetData from being pushed
            ' negative.
            If (value < 0) Then
                value = 0
            End If
            ' Never change anything here.
            _Selection_Size = value
        End Set
    End Property
    Private _Selection_Size As Integer = 0
    Public Property Selection_Shift() As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Shift
        Get
            Return _Selection_Shift
        End Get
        Set(ByVal value As Integer) 'Let value equals the size of data that we will focus the data on. 
            ' Shift is clamped the same way; with both window size and shift at zero, GetData
            ' starts at index 0.
            If (value < 0) Then
                value = 0
            End If
            _Selection_Shift = value
        End Set
    End Property
    Dim _Selection_Shift As Integer

    <Attributes.FormSeparator("Target Value Criteria")>
    <Attributes.FormDisplayTrigger>
    Public Property [Operator] As CommonShared.EnumOperatorTypes = CommonShared.EnumOperatorTypes.None

    <Display(Name:="Upper range")>
    Public Property Value_1 As Double = 0

    <Display(Name:="Lower range")>
    Public Property Value_2 As Double = 0

    ''' <summary>
    ''' Specifies the unit in which to compare the ROC change benchmark.
    ''' </summary>
    <Display(Description:="Specifies the unit in which to compare the ROC change benchmark.")>
    Public Property Rate_Unit As Enums.EnumMarketCycleUnit = Enums.EnumMarketCycleUnit.Minute

    ''' <summary>
    ''' Builds a rule for the property that just changed. Only the operator and the true-range type
    ''' produce show or hide lists; any other name returns an empty rule.
    ''' </summary>
    Public Function GetDataFormDisplayRules(ByVal PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules

        Dim l As New List(Of String)
        Dim Rule As New Rules.DataFormDisplayRule
        Dim MyList As New List(Of String)

        Select Case PropertyName
            Case NameOf([Operator])
                MyList.AddRange(New String() {NameOf(Value_2)})
                ' Value_2, the lower range, is shown only when the operator needs a second bound,
                ' and is hidden for single-value operators.
                If CommonShared.RequiresSecondValue([Operator]) Then
                    Rule.ShowProperties.AddRange(MyList)
                Else
                    Rule.HideProperties.AddRange(MyList)
                End If

            Case NameOf(True_Range_Type)
                MyList.AddRange(New String() {NameOf(Include_Current_Candle)})
                ' When the true-range type uses only the current candle, the
                ' include-current-candle option is hidden from the form.
                If DataHelper.RequiresCurrentCandleOnly(True_Range_Type) Then
                    Rule.HideProperties.AddRange(MyList)
                Else
                    Rule.ShowProperties.AddRange(MyList)
                End If

        End Select

        Return Rule
    End Function

    ''' <summary>
    ''' Successfully complete all request by claiming the request 
    ''' is safe
    ''' </summary>
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function
End Class

<System.Serializable>
Public NotInheritable Class Rate_Of_Change_Advanced
    Inherits LocalSignalBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Return New Addin.AddinClassInfo With {
                .Title = "[i] Rate Of Change Advanced",
                .Description = "Compares the Rate of change to target values using statistical methods and rate of change units i.e ( cents / minute ).",
                .UniqueGUID = "AAE8B336-A311-49CF-9CAF-96D82F14064F",
                .AddinType = Addin.AddinClassInfo.EnumAddinType.Signal_Addin,
                .Released = New Date(2016, 7, 16)
            }
        End Get
    End Property

    ''' <summary>
    ''' Generate and emit statistic values.
    ''' </summary>
    Public Function GetData(ByVal e As Rate_Of_Change_AdvancedInput) As Addin.SignalOutput

        Dim result As New Addin.SignalOutput

        ' Errors are rebuilt from the input. If none were reported, a generic "Check input" is
        ' added so the returned result still carries an error.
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
            ' Offset is the first index with a full window of size plus shift behind it. For
            ' example, a window of 14 and a shift of 2 give Offset 15, so with 20 candles only
            ' indices 15 to 19 are evaluated. Math.Max covers the zero/zero case, which would
            ' otherwise give -1.
            Dim Offset As Integer = Math.Max(e.Selection_Window_Size + e.Selection_Shift - 1, 0)
            Dim hint = e.RequestHint

            ' Operate on each item in the array .
            For i As Integer = Offset To MaxIndex

                Dim selection = DataHelper.GetSelectionData(e, ODHL, i)

                ' The (i - 1) >= 0 test only excludes index 0, which the loop reaches only when
                ' Offset is 0.
                If ((Not selection Is Nothing) AndAlso (selection.Count > 0) AndAlso ((i - 1) >= 0)) Then

                    ' True-range values come from the selected window using the chosen type;
                    ' Include_Current_Candle decides whether the newest candle's range is
                    ' included.
                    Dim atts = DataHelper.GetATRValues(e.True_Range_Type, selection, e.Include_Current_Candle)

                    If ((Not atts Is Nothing) AndAlso (atts.Count > 0)) Then

                        ' The averaged range is converted from the input's bar interval into
                        ' Rate_Unit, so the targets are compared as price movement per that unit.
                        Dim rocValue = DataHelper.ConvertUnits(DataHelper.CalcAverage(atts, e.AverageType), e.Interval, e.Rate_Unit)

                        ' Value_1 is passed as the upper bound and Value_2 as the lower one,
                        ' matching their display names.
                        If CommonShared.CompareValues(rocValue, e.Operator, e.Value_1, e.Value_2) Then
                            ' Each item is tied to candle i, so there is at most one item per
                            ' qualifying candle.
                            result.Data.Add(New Addin.SignalOutputItem(ODHL.Data(i), e.Signals))
                        End If

                    End If

                End If

            Next

            ' Process runs only when the data-count check passed; otherwise the result carries
            ' just the "Data not ready!" error.
            Process(result, e)

        Else
            result.Errors.Add("Data not ready!")
        End If

        Return result

    End Function

End Class

#End Region
