' Holds the Awesome Oscillator settings: periods, moving-average type, price types, and which
' value and histogram tests decide a signal. IsValid must pass before the signal class requests
' data. That class then copies this object twice and sets the hidden Period to each period in
' turn.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Attributes
Imports garleDor.Data
Imports garleDor.Enums
<Serializable()>
Public NotInheritable Class Awesome_OscillatorInput
    Inherits LocalSignalInputBase

    <Display(Description:="Specifies the type of signal to emit when criteria is met.")>
    Public Property Signals As SignalOutputItem.EnumSignalType = SignalOutputItem.EnumSignalType.Buy

    <Display(Description:="Appends the previous trading day to historical data. This feature allows the moving average calculation to include the previous days data also.")>
    Public Property Append_Previous_Trading_Day As Boolean
    <FormSeparator("Moving Averages")>
    Public Property Moving_Average_Type As DataHelper.MovingAverageList = DataHelper.MovingAverageList.Sma

    <Display(Description:="Specifies the price type to use for calculating the moving average.")>
    Public Property Slow_Price_Type As HistoricalDataPointChain.EmumValueType = HistoricalDataPointChain.EmumValueType.Close
    Public Property Slow_Period As Integer = 12

    <Display(Description:="Specifies the number of periods to offset data points. To shift data points forward in time use a 1 or greater. To shift them backward use -1 or lesser.")>
    Public Property Slow_Period_Offset As Decimal = 0
    <Display(Description:="Specifies the price type to use for calculating the moving average.")>
    Public Property Fast_Price_Type As HistoricalDataPointChain.EmumValueType = HistoricalDataPointChain.EmumValueType.Close
    Public Property Fast_Period As Integer = 5
    ''' <summary>
    ''' Hidden from the form and overwritten on each copy before a moving average is built, so
    ''' neither line uses this default.
    ''' </summary>
    <HideFormMember()> Public Property Period As Integer = 5

    <Display(Description:="Specifies the solution to use value to emit signals.")>
    <FormSeparator("Signal")>
    Public Property Use_Value_Signal As Boolean = True

    <Display(Description:="Specifies the signal to occur at various levels above or below zero.")>
    Public Property Value_Signal_Type As EnumValueSignalType

    Enum EnumValueSignalType
        Crossing_Above_Zero
        Crossing_Below_Zero
        Anytime_Above_Zero
        Anytime_Below_Zero
    End Enum

    <Display(Description:="Specifies the solution to use the histogram ( red , green ) value to emit signals.")>
    Public Property Use_Histogram_Levels As Boolean = True

    <Display(Description:="Specifies the signal to occur when various conditions of the histogram are met.")>
    Public Property Histogram_Level_Type As EnumHistogramLevelType

    Enum EnumHistogramLevelType
        Green
        Red
        Red_to_Green
        Green_To_Red
    End Enum

    Public Overrides ReadOnly Property SubTitle As String

        Get
            ' With default settings, this reads as the symbol followed by " Sma S(Close 12 0)
            ' F(Close 5) ". Underscores in price type names become spaces, and {5}, the offset,
            ' sits inside the slow group.
            Return String.Format(Symbol + " {0} S({1} {2} {5}) F({3} {4}) ", Moving_Average_Type.ToString, Slow_Price_Type.ToString.Replace("_", " "), Slow_Period, Fast_Price_Type.ToString.Replace("_", " "), Fast_Period, Slow_Period_Offset)

        End Get

    End Property

    ''' <summary>
    ''' Errors are cleared first, so only this check's messages remain. Both periods must be at
    ''' least 1, and the slow period must not be below the fast one. Equal periods pass, which gives
    ''' a zero index gap in the signal's pairing loop.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        Errors.Clear()
        If Slow_Period < 1 OrElse Fast_Period < 1 Then Errors.Add("Input values must be greater than zero.") : Return False
        If Slow_Period >= Fast_Period Then Return True
        Errors.Add("Slow period is less than the fast period.") : Return False

    End Function

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

End Class
