Imports System.ComponentModel.DataAnnotations
Imports garleDor.Data
Imports garleDor.Enums

''' <summary>
''' Settings of the Fibonacci levels signal: how pivots are found, how far apart the two pivots may
''' lie (fixed or in ATRs), which level between them counts and how price must meet it.
''' </summary>
<Serializable()>
Public NotInheritable Class FibonacciInput
    Inherits LocalSignalInputBase

    ''' <summary>The retracement levels, in tenths of a percent of the move between the pivots.</summary>
    Public Enum EnumFibonacciLevel
        Level_23_6 = 236
        Level_38_2 = 382
        Level_50_0 = 500
        Level_61_8 = 618
        Level_78_6 = 786
        Level_100_0 = 1000
        Level_161_8 = 1618
    End Enum

    <Attributes.FormSeparator("Level")>
    <Display(Description:="Specifies the Fibonacci level, as a share of the move between the two pivots, that price must meet.")>
    Public Property Fibonacci_Level As EnumFibonacciLevel = EnumFibonacciLevel.Level_61_8

    <Display(Description:="Specifies whether the level must be crossed or only traded above or below.")>
    Public Property Signal_Method As DataHelper.EnumSignalMethod = DataHelper.EnumSignalMethod.Crossing_Above_or_Below

    <Attributes.FormSeparator("Pivots")>
    <Display(Description:="Specifies the pattern used to find the pivots.")>
    Public Property Search_Type As SwingPoint.EnumSwingPointSearchType = SwingPoint.EnumSwingPointSearchType.Simple_3_Point_Pattern

    <Display(Description:="Number of bars the newest pivot must lie behind the current bar.")>
    Public Property Look_Back As Integer = 3

    <Display(Description:="Finds pivots only in completed intervals, leaving out the bar still forming.")>
    Public Property Use_Complete_Intervals_Only As Boolean = True

    <Attributes.FormSeparator("Peak To Valley Distance")>
    <Display(Description:="Specifies whether the distance between the pivots is fixed or measured in ATRs.")>
    Public Property Peak_To_Valley_Selection As EnumATRBasedContraintSelection = EnumATRBasedContraintSelection.Average_True_Range

    <Display(Description:="CH = Current High , PL = Previous Low , CL = Current Low , PC = Previous Close")>
    Public Property ATR_Type As HistoricalDataPoint.EnumTrueRangeType = HistoricalDataPoint.EnumTrueRangeType.StandardATR

    <Display(Description:="The least distance between the pivots, in ATRs.")>
    Public Property Minimum_ATR_Factor As Decimal = 1

    <Display(Description:="The greatest distance between the pivots, in ATRs.")>
    Public Property Maximum_ATR_Factor As Decimal = 10

    <Display(Description:="Narrows the ATR distances with the fixed Minimum and Maximum.")>
    Public Property Apply_Fixed_Min_Max As Boolean

    <Display(Description:="The least distance between the pivots, in money units. Zero sets no limit.")>
    Public Property Minimum As Decimal

    <Display(Description:="The greatest distance between the pivots, in money units. Zero sets no limit.")>
    Public Property Maximum As Decimal

    ''' <summary>
    ''' The price at the chosen level of the move from the newest pivot (LastPivot) back toward the
    ''' older one: from a swing low up (IsLowPivot), from a swing high down.
    ''' </summary>
    Public Function GetFibonacciLevel(LastPivot As Decimal, PriorPivot As Decimal, IsLowPivot As Boolean) As Decimal
        Dim ratio = CDec(Fibonacci_Level) / 1000D
        Dim move = Math.Abs(PriorPivot - LastPivot)
        Return If(IsLowPivot, LastPivot + move * ratio, LastPivot - move * ratio)
    End Function

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return Me.GetAutoInputTitle
        End Get
    End Property

End Class
