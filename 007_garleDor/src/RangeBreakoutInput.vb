''' <summary>
''' Holds the settings for a range breakout signal: how the range is picked, how a breakout is
''' judged, and a window of past candles given by a shift and a size. The shift and size setters
''' clamp values below 1 up to 1. GetDataFormDisplayRules shows Selection_Window_Size only when
''' Selection_Method is Previous_Candles. HasEnoughData uses the same split, needing shift plus size
''' data points for Previous_Candles and the shift alone otherwise.
''' </summary>
<Serializable()>
Public NotInheritable Class RangeBreakoutInput
    Inherits LocalSignalInputBase
    Implements Interfaces.IGenerateDataFormDisplayRules
    Implements Interfaces.IHistoricalDataWindowSelection
    Public Enum EnumOffsetType
        Time
        Candles
    End Enum
    Public Enum EnumRangeBreakoutSelectionMethod
        Intraday_Highs_Lows
        Highs_Lows
        Flat_Spots
        Highs_Lows_and_Flat_Spots
        Previous_Candles
    End Enum
    Public Enum EnumBreakOutMethod
        Cross_Above_or_Below_Range
        Trading_Above_Or_Below_Range
    End Enum
    ''' <summary>
    ''' Only the name "Selection_Method" produces a rule; any other name returns an empty rule, so
    ''' nothing is shown or hidden. ExceptionsToClear is never filled.
    ''' </summary>
    Public Function GetDataFormDisplayRules(ByVal PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim OutputRule As New Rules.DataFormDisplayRule
        Dim PropertiesToUpdate As New List(Of String)
        Dim ExceptionsToClear As New List(Of String)

        Select Case PropertyName
            Case "Selection_Method"
                PropertiesToUpdate.Add("Selection_Window_Size")
                Select Case Selection_Method
                    Case EnumRangeBreakoutSelectionMethod.Previous_Candles
                        OutputRule.ShowProperties.AddRange(PropertiesToUpdate)
                    Case Else
                        OutputRule.HideProperties.AddRange(PropertiesToUpdate)
                End Select
        End Select
        Return OutputRule
    End Function

    <ComponentModel.DataAnnotations.Display(Description:="Specifies the method used to determine how a range based signal is derived.")>
    Public Property Breakout_Method As EnumBreakOutMethod = EnumBreakOutMethod.Cross_Above_or_Below_Range
    
    ''' <summary>
    ''' GetDataFormDisplayRules handles this property's name, and its current value decides whether
    ''' the window size is shown.
    ''' </summary>
    <ComponentModel.DataAnnotations.Display(Description:="Determines the methods used to determine when a breach of high or low occurs.")>
    <Attributes.FormDisplayTrigger()>
    Public Property Selection_Method As EnumRangeBreakoutSelectionMethod = EnumRangeBreakoutSelectionMethod.Previous_Candles
    
    ''' <summary>
    ''' Starts at 1, and the setter keeps it at 1 or more, so setting 0 or -5 stores 1.
    ''' </summary>
    Private _Selection_Size As Integer = 1
    <ComponentModel.DataAnnotations.Display(Description:="Specifies ending position of historical candle selection.")>
    Public Property Selection_Window_Size As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Window_Size
        Get
            Return _Selection_Size
        End Get
        Set(ByVal value As Integer)
            If value < 1 Then
                value = 1
            End If
            _Selection_Size = value
        End Set
    End Property

    ''' <summary>
    ''' This field backs Selection_Shift. It follows the same rule of a floor of 1.
    ''' </summary>
    Private _Minimum_Offset As Integer = 1
    <ComponentModel.DataAnnotations.Display(Name:="Selection Shift", Description:="Specifies starting position of historical candle selection.")>
    Public Property Selection_Shift As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Shift
        Get
            Return _Minimum_Offset
        End Get
        Set(ByVal value As Integer)
            If value < 1 Then
                value = 1
            End If
            _Minimum_Offset = value
        End Set
    End Property
    
    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' For Symbol "ABC", shift 2 and size 3, the result is "ABC O(2) Z(3) B(Cross Above or
            ' Below Range) M(Previous Candles)". Trim removes the trailing spaces, and also the
            ' leading one when Symbol is empty.
            Return (MyBase.Symbol & String.Format(" O({0}) Z({1}) B({2}) M({3})  ", Selection_Shift, Selection_Window_Size, Breakout_Method.ToString.Replace("_", " "), Selection_Method.ToString.Replace("_", " "))).Trim
        End Get
    End Property
    Public Function GetOffset() As Integer
        Return Me.Selection_Shift
    End Function

    Public Function HasEnoughData(ByVal DataCount As Integer) As Boolean
        Select Case Selection_Method
            Case EnumRangeBreakoutSelectionMethod.Previous_Candles
                ' With shift 2 and size 3, at least 5 data points are needed. Under any other
                ' method the same settings need only 2.
                Return (DataCount >= (GetOffset() + Me.Selection_Window_Size))
            Case Else
                Return (DataCount >= GetOffset())
        End Select
    End Function
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function


End Class
