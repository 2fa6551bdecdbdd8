' Holds the user-set parameters for the generic chart pattern scan: trim settings, the size and
' shift of the candle window, which price of each candle is compared, and the score threshold.
' GenericChartPatternLoader reads the window size, shift, price point and tolerance to slice and
' score each window.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Attributes
Imports garleDor.Data
Imports garleDor.Interfaces
<Serializable>
Public NotInheritable Class GenericChartPatternInput
    Inherits PatternInputBase
    Implements IHistoricalDataWindowSelection

    Enum EnumTrimStyle
        Percentage_Pattern_Points
    End Enum
    <Display(Description:="Trims the current pattern from the left side by specified type. Affords custom pattern to be created from an existing pattern.")>
    Public Property Left_Trim_Style As EnumTrimStyle
    <Display(Description:="Amount to trim the template pattern by from the left side. Percentages should be expressed in numbers from 0 to 100.")>
    Public Property Left_Trim_Amount As Integer

    Public Property Right_Trim_Style As EnumTrimStyle
    <Display(Description:="Amount to trim the template pattern by from the left side. Percentages should be expressed in numbers from 0 to 100.")>
    Public Property Right_Trim_Amount As Integer

    ''' <summary>
    ''' Default window of 14 candles.
    ''' </summary>
    Private _Selection_Size As Integer = 14
    Private _Selection_Offset As Integer
    Private _Price_Point_Type As Data.HistoricalDataPoint.EnumPricePointType = HistoricalDataPoint.EnumPricePointType.Close
    ''' <summary>
    ''' Default threshold of 2. The loader reports a match only when the pattern check score is
    ''' strictly greater than this value.
    ''' </summary>
    Private _Comparison_Tolerance As Double = 2
    ''' <summary>
    ''' Number of candles in each compared window. For example, size 14 with shift 0 gives windows
    ''' of 14 consecutive candles ending at each bar from index 13 onward.
    ''' </summary>
    <Display(Description:="Specifies ending position of historical candle selection. Zero denotes no ending selection, while 5 equals 5 candles in the past.")>
    <FormSeparatorAttribute("Size")>
    Public Property Selection_Window_Size As Integer Implements IHistoricalDataWindowSelection.Selection_Window_Size
        Get
            Return Me._Selection_Size
        End Get
        Set(value As Integer)
            If value < 0 Then value = 0
            Me._Selection_Size = value
        End Set
    End Property


    ''' <summary>
    ''' Offset between a window and the bar it flags. For bar i, the window covers candles
    ''' i-size-shift+1 to i-shift, so size 14, shift 3 and i 16 give candles 0 to 13.
    ''' </summary>
    <Display(Name:="Selection Shift", Description:="Specifies starting position of historical candle selection. Zero denotes current candle, while 3 equals 3 candles in the past.")>
    Public Property Selection_Shift As Integer Implements IHistoricalDataWindowSelection.Selection_Shift
        Get
            Return Me._Selection_Offset
        End Get
        Set(value As Integer)
            If value < 0 Then value = 0
            Me._Selection_Offset = value
        End Set
    End Property

    ''' <summary>
    ''' Chooses which price of each candle is normalized into the candidate curve, Close by default.
    ''' </summary>
    Public Property Price_Point_Type As Data.HistoricalDataPoint.EnumPricePointType
        Get
            Return Me._Price_Point_Type
        End Get
        Set(value As Data.HistoricalDataPoint.EnumPricePointType)
            Me._Price_Point_Type = value
        End Set
    End Property
    Public Property Comparison_Tolerance As Double
        Get
            Return _Comparison_Tolerance
        End Get
        Set(value As Double)
            _Comparison_Tolerance = value
        End Set
    End Property

    ''' <summary>
    ''' Reports every request as safe, whatever the property values.
    ''' </summary>
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function
End Class
