' Holds the settings for the spread indicator: for each of two sides, a dotted addin key or the
' raw-price marker, plus its period, symbol, price point and pen. It also holds the span rules
' (units, absolute values, optional averaging) and the selection window values.
' GetCustomDataFormList builds the key lists that the two Technical properties are chosen from,
' and GetSpanValue turns one pair of values into a span.
Imports garleDor.Attributes
Imports garleDor.Interfaces
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel

<Serializable()>
Public Class Spread_IndicatorSharedInput
    Inherits GenericTechincalInput
    Implements ICreateCustomDataFormList, IHistoricalDataWindowSelection

    ''' <summary>
    ''' GetData compares Technical_1 and Technical_2 with SymbolsValueOnly to choose raw symbol
    ''' prices over an addin.
    ''' </summary>
    Friend Const MatchString As String = "Match.Match"
    Friend Const SymbolsValueOnly As String = "SVO"

    <HideFormMember>
    Public Overrides Property Period As Integer

    <HideFormMember>
    Public Overridable Shadows Property Offset As Decimal

#Region "Technical #1 Properties"
    ''' <summary>
    ''' Holds a dotted key whose first part picks the addin and whose second part is its tag, or
    ''' SymbolsValueOnly, which is the default here.
    ''' </summary>
    <FormSeparator("Technical #1")>
    <GeneratesCustomListOnDataForm()>
    Public Property Technical_1 As String = SymbolsValueOnly

    Public Property Technical_1_Period As Integer = 8

    ''' <summary>
    ''' Left Nothing or empty, the main Symbol is used instead.
    ''' </summary>
    Public Property Technical_1_Symbol As String

    ''' <summary>
    ''' The price point read from raw candles when Technical_1 is SymbolsValueOnly.
    ''' </summary>
    Public Property Technical_1_Symbol_Trigger As Data.HistoricalDataPoint.EnumPricePointType = Data.HistoricalDataPoint.EnumPricePointType.Close

    <HidesAtConditionConfiguration()>
    Public Property Technical_1_Pen As Windows.Media.Pen

#End Region

#Region "Technical #2 Properties"
    <GeneratesCustomListOnDataForm()>
    <FormSeparator("Technical #2")>
    Public Property Technical_2 As String = "Wma.Sma"
    Public Property Technical_2_Period As Integer = 8
    Public Property Technical_2_Symbol As String
    Public Property Technical_2_Symbol_Trigger As Data.HistoricalDataPoint.EnumPricePointType = Data.HistoricalDataPoint.EnumPricePointType.Close

    ''' <summary>
    ''' This pen also draws the span series.
    ''' </summary>
    <HidesAtConditionConfiguration()>
    Public Property Technical_2_Pen As Windows.Media.Pen

#End Region

    <FormSeparator("Observation Methods")>
    <System.ComponentModel.DataAnnotations.Display(Description:="Directs signal to apply additional math to base span calculation.")>
    Public Property Use_Average_Type As Boolean
    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the method used to calculate the span value after base span value is calculated.")>
    Public Property Average_Type As Enums.EnumMathAverageType = Enums.EnumMathAverageType.Sma

#Region "Selection & Sizing"
    Private _Selection_Size As Integer = 0

    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies total candles in historical selection. Zero denotes select all candles. Only is used if 'Use Average Type' is checked.")>
    <FormSeparator("Sizing & Selection")>
    Public Property Selection_Window_Size As Integer Implements IHistoricalDataWindowSelection.Selection_Window_Size
        Get
            Return _Selection_Size
        End Get
        Set(value As Integer)
            ' Negative values are clamped, so -3 is stored as 0.
            If value < 0 Then value = 0
            _Selection_Size = value
        End Set
    End Property
    Public Property Selection_Shift As Integer Implements IHistoricalDataWindowSelection.Selection_Shift
        Get
            Return _Selection_Shift
        End Get
        Set(value As Integer)
            If value < 0 Then value = 0
            _Selection_Shift = value
        End Set
    End Property
    Dim _Selection_Shift As Integer

#End Region


    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the unit used to calculate the comparative values.", [Order]:=1000)>
    <FormDisplayTrigger>
    <FormSeparator("Target")>
    Public Property Target_Units As Enums.EnumAmountUnit
        Get
            Return _Target_Units
        End Get
        Set(value As Enums.EnumAmountUnit)
            _Target_Units = value
        End Set
    End Property

    <System.ComponentModel.DataAnnotations.Display(Description:="Force the calculated span values to be positives regardless of original calculation.", [Order]:=1000)>
    Public Property Force_To_Absolute As Boolean
        Get
            Return _Force_To_Absolute
        End Get
        Set(value As Boolean)
            _Force_To_Absolute = value
        End Set
    End Property

    Dim _Target_Units As Enums.EnumAmountUnit
    ''' <summary>
    ''' Returns the part after the dot, so "Wma.Sma" gives "Sma".
    ''' </summary>
    Private Function GetTechnical1Name() As String
        Return Me.Technical_1.Split(".")(1)
    End Function
    Private Function GetTechnical2Name() As String
        Return Me.Technical_2.Split(".")(1)
    End Function

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return Me.GetAutoInputTitle
        End Get
    End Property

    Public Overrides Function IsValid() As Boolean
        ' Errors are cleared first so repeated validation does not pile up messages; either period
        ' below 1, such as 0, fails.
        Me.Errors.Clear()
        If Technical_1_Period < 1 OrElse Technical_2_Period < 1 Then
            Me.Errors.Add("Period values must be greater than zero.")
            Return False
        End If
        Return Not Me.Errors.HasErrors
    End Function

    Private _Force_To_Absolute As Boolean

#Region "ICreateCustomDataFormList Implementations"
    Public Function GetCustomDataFormList(PropertyName As String) As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String)) Implements Interfaces.ICreateCustomDataFormList.GetCustomDataFormList
        Dim att As New List(Of KeyValuePair(Of String, String))
        Dim adins = DataHelper.GetAllGenericAddins()
        ' Only single-series marker addins are offered, keyed as value & "." & tag to match the
        ' format GetDataFromAddin splits.
        adins.Where(Function(a) a.Key.ChartsMultipleSeries = False AndAlso a.Key.ChartType = Addin.AddinClassInfo.EnumChartType.Marker).ToList.ForEach(Sub(i) att.Add(New KeyValuePair(Of String, String)(i.Value & "." & i.Key.Tag, i.Key.Title)))
        ' The match entry is added only when PropertyName equals this exact string, and the SVO
        ' entry is then inserted at index 0 so it always heads the list.
        If PropertyName = "Technical_2_Technical" Then
            att.Insert(0, New KeyValuePair(Of String, String)(MatchString, "Match Slow Indicator"))
        End If
        att.Insert(0, New KeyValuePair(Of String, String)(SymbolsValueOnly, "Use symbol value only"))
        Return att
    End Function

    Friend Function GetSpanValue(t1 As Decimal, t2 As Decimal) As Decimal
        Dim total As Decimal
        ' In percent units the change comes from DataHelper.PercentageChangeSimple; otherwise it
        ' is t2 - t1, so t1 = 105 and t2 = 100 give -5, which Force_To_Absolute turns into 5.
        If Target_Units = Enums.EnumAmountUnit.Percent Then
            total = CDec(DataHelper.PercentageChangeSimple(CDbl(t1), CDbl(t2)))
        Else
            total = t2 - t1
        End If

        If Force_To_Absolute Then
            total = System.Math.Abs(total)
        End If

        Return total
    End Function


#End Region
End Class
