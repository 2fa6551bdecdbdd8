' Holds the user-editable settings for two signal add-ins: one that crosses a pair of indicators,
' and one that compares the current candle with a window of past candles. Both classes extend
' LocalSignalInputBase and build a SubTitle from their current settings. The signal code reads
' these settings before it fetches data. TechnicalCrossesInput checks its periods in IsValid and
' fills the form dropdowns through GetCustomDataFormList. The list keys use the same "prefix.tag"
' form that its private helpers later split apart for the SubTitle.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel
Imports garleDor.Attributes
Imports garleDor.Data

<Serializable>
Public NotInheritable Class TechnicalCrossesInput
    Inherits LocalSignalInputBase
    Implements Interfaces.ICreateCustomDataFormList

    ''' <summary>
    ''' Not shown on the form; TechnicalPairCrosses.GetParameterArray places it fourth in the array
    ''' it builds.
    ''' </summary>
    Friend Property Period As Integer = 5
    <Display(Description:="Specifies the slow indicator.")>
    <GeneratesCustomListOnDataForm>
    Public Property Slow_Technical As String = "Wma.Sma"
    Public Property Slow_Period As Integer = 12
    <Display(Description:="Specifies the number of periods to offset data points. To shift data points forward in time use a 1 or greater. To shift them backward use -1 or lesser. Decimals are valid.")>
    Public Property Slow_Period_Offset As Decimal = 0
    ''' <summary>
    ''' Specifies the fast indicator.
    ''' </summary>
    <Display(Description:="Specifies the fast indicator.")>
    <GeneratesCustomListOnDataForm>
    Public Property Fast_Technical As String = MatchString
    ''' <summary>
    ''' Placeholder key meaning "use the slow indicator"; it is offered only in the Fast_Technical
    ''' list, and TechnicalPairCrosses swaps in the slow key when it runs.
    ''' </summary>
    Friend Const MatchString As String = "Match.Match"
    ''' <summary>
    ''' Specifies the number of periods for the overall calculation. Max and min calculations use the total period.
    ''' </summary>
    Public Property Fast_Period As Integer = 5

    ''' <summary>
    ''' Returns the second dot-separated segment, so "Match.Match" gives "Match" and "Wma.Sma" gives
    ''' "Sma"; a key with no dot leaves no index 1, and the call throws.
    ''' </summary>
    Private Function Fast_Technical_Enumerator() As String
        Return Fast_Technical.Split(CChar("."))(1)
    End Function

    Private Function Slow_Technical_Enumerator() As String
        Return Slow_Technical.Split(CChar("."))(1)
    End Function


    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' Arguments are placed by index, so the offset (argument 5) appears inside the slow
            ' group; with the defaults, the text is the symbol followed by "Sma(12, 0 Offset)
            ' Match(5)".
            Return String.Format("{0} {1}({2}, {5} Offset) {3}({4})", Symbol, Slow_Technical_Enumerator, Slow_Period, Fast_Technical_Enumerator, Fast_Period, Slow_Period_Offset).Trim
        End Get
    End Property

    ''' <summary>
    ''' Clears earlier errors first so each call reports only the current state; passes only when
    ''' both periods are at least 1 and Slow_Period is not below Fast_Period, so 12/5 and 5/5 pass
    ''' while 5/12 and 0/5 fail.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        With Me
            .Errors.Clear()
            If .Slow_Period < 1 OrElse .Fast_Period < 1 Then
                .Errors.Add("Slow Period and Fast Period values must be greater than zero.")
                Return False
            ElseIf .Slow_Period >= .Fast_Period Then
                Return True
            Else
                .Errors.Add("Slow period is less than fast period.")
                Return False
            End If
        End With

    End Function

    Public Function GetCustomDataFormList(PropertyName As String) As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String)) Implements Interfaces.ICreateCustomDataFormList.GetCustomDataFormList

        ' Lists each generic add-in that charts a single series on a Cartesian chart, keyed as
        ' value plus "." plus tag and labelled by its title; the Fast_Technical list also gets the
        ' match placeholder at position 0 so it shows first.
        Dim l As New System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String))
        Dim Indicators = DataHelper.GetAllGenericAddins()
        Indicators.Where(Function(a) a.Key.ChartsMultipleSeries = False AndAlso a.Key.ChartType = Addin.AddinClassInfo.EnumChartType.CartesianChart).ToList.ForEach(Sub(i) l.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(i.Value & "." & i.Key.Tag, i.Key.Title)))
        If PropertyName = "Fast_Technical" Then
            l.Insert(0, New System.Collections.Generic.KeyValuePair(Of String, String)(MatchString, "Match Slow Indicator"))
        End If
        Return l
    End Function

End Class

<Serializable>
Public NotInheritable Class BreakoutBreakDownInput
    Inherits LocalSignalInputBase
    Implements Interfaces.IHistoricalDataWindowSelection
    <Display(Description:="Specifies the type of signal to emit when trading above or below selected intraday metric.")>
    Public Property Signals As Addin.SignalOutputItem.EnumSignalType = Addin.SignalOutputItem.EnumSignalType.Buy
    <Display(Description:="Specifies the type of point that will trigger an action.")>
    <FormSeparator("Trigger")>
    Public Property Candle As HistoricalDataPoint.EnumPricePointType = HistoricalDataPoint.EnumPricePointType.HighLow

    <Display(Description:="Specifies the which type of price level to observe. Above would indicate higher than specified price point type.")>
    Public Property Level As DataHelper.EnumLevelAboveBelowType

    ''' <summary>
    ''' Backing field so the setter can clamp the size; it never holds less than 1.
    ''' </summary>
    Private _Selection_Size As Integer = 2
    <FormSeparator("Candle Selection")>
    <Display(Description:="Specifies ending position of historical candle selection.")>
    Public Property Selection_Window_Size As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Window_Size
        Get
            Return _Selection_Size
        End Get
        Set(value As Integer)
            ' Values below 1, such as 0 or -3, are stored as 1, so the selection window always
            ' spans at least one candle.
            If value < 1 Then
                value = 1
            End If
            _Selection_Size = value
        End Set
    End Property
    <Display(Description:="Specifies ending position of historical candle selection.")>
    Public Property Selection_Shift As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Shift
    <Display(Description:="Specifies the limiting factor when calculating price levels.")>
    Public Property Selection_Price_Point_Limit As Enums.EnumMaxMinType
    <Display(Description:="Specifies the type of prices to use when calculating the prices levels to compare. Example :'Highs' would use the highs of the selected candles in comparison to the current candles price point.")>
    Public Property Selection_Price_Point As HistoricalDataPoint.EnumPricePointType = HistoricalDataPoint.EnumPricePointType.High
    <Display(Description:="Specifies the amount to offset the selection price point. Example : a value of -.05 would deduct .05 from the 'Highs'9 (if chosen) as the comparative selection price point value.")>
    Public Property Selection_Price_Offset As Decimal

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' Enum settings are turned into text through DataHelper.EnumToTitle; Trim removes the
            ' trailing spaces in the format string.
            Return String.Concat(Symbol, String.Format(" g({0}) c({1}) p({2}) s({3}) t({4})  ", DataHelper.EnumToTitle(Signals), DataHelper.EnumToTitle(Level), DataHelper.EnumToTitle(Candle), Selection_Window_Size, Selection_Shift)).Trim
        End Get
    End Property

    ''' <summary>
    ''' Returns True for every instance, whatever the settings.
    ''' </summary>
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function


End Class
