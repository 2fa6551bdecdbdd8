' Holds the settings for the candle and moving-average trendline crossing signal. Both lookback
' properties clamp values below 2 up to 2, so each trendline always has at least two points.
' SubTitle summarises the settings. The display rule shows or hides Period depending on the chosen
' moving-average type.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Addin
Imports garleDor.Attributes
Imports garleDor.Data

<Serializable()>
Public NotInheritable Class CandlesToMATrendLineProjectionInput
    Inherits LocalSignalInputBase
    Implements Interfaces.IGenerateDataFormDisplayRules

    Public Enum EnumCandlesToMATrendLineProjectionMethod
        First_and_Last_Candle
        Linear_Regression
    End Enum

    ''' <summary>
    ''' getresult branches on this value to decide how the two lines' endpoints are chosen.
    ''' </summary>
    <Display(Description:="Method used to determine how the trendline is calculated.")>
    Friend Property Projection_Method As EnumCandlesToMATrendLineProjectionMethod = EnumCandlesToMATrendLineProjectionMethod.First_and_Last_Candle

    ''' <summary>
    ''' GetData multiplies this by Interval and treats the result as minutes ahead of the current
    ''' candle.
    ''' </summary>
    <Display(Description:="Maximum number of candles that the projected trendlines intersection must occur at or before.")>
    Property Maximum_Intersection_Distance As Integer = 2

    ''' <summary>
    ''' Backing field for Candles_Look_Back. It starts at 2, the minimum the setter allows.
    ''' </summary>
    Private _Candles As Integer = 2
    <Display(Description:="Number of candles to look back when determining trendline projection for the prices. Minimum value is 2. Example a value of 2 would select the current and previous candle.")>
    Property Candles_Look_Back As Integer
        Set(value As Integer)
            If value < 2 Then value = 2
            _Candles = value
        End Set
        Get
            Return _Candles
        End Get
    End Property

    <Display(Name:="Trendline Price Type", Description:="Specifies price type to use when determining price trendline.")>
    Property Compare_Type As HistoricalDataPoint.EnumPricePointType = HistoricalDataPoint.EnumPricePointType.Close

    ''' <summary>
    ''' Trim applies to the formatted part only. With defaults it reads "c(2) t(Sma) l(2) e(Close)
    ''' d(2) p(First_and_Last_Candle)", appended directly to Symbol.
    ''' </summary>
    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return Symbol & String.Format(" c({0}) t({1}) l({2}) e({3}) d({4}) p({5})",
                                          Me.Candles_Look_Back,
                                          Me.Moving_Average_Type.ToString,
                                          Me.Moving_Average_Look_Back.ToString,
                                          Me.Compare_Type.ToString,
                                          Me.Maximum_Intersection_Distance.ToString,
                                          Me.Projection_Method.ToString).Trim
        End Get
    End Property
#Region "Moving Average"


    <Display(Description:="Specifies price type to use when determining the moving average.")>
    Public Property Moving_Average_Price_Type As HistoricalDataPointChain.EmumValueType = HistoricalDataPointChain.EmumValueType.Typical_Weighted

    ''' <summary>
    ''' GetDataFormDisplayRules has a case for this property, so changing it can show or hide
    ''' Period.
    ''' </summary>
    <FormDisplayTrigger>
    Public Property Moving_Average_Type As DataHelper.MovingAverageList = DataHelper.MovingAverageList.Sma

    ''' <summary>
    ''' GetData also counts Period in its required history, so a larger Period delays the first
    ''' signal candle.
    ''' </summary>
    <Display(Description:="Moving average period.")>
    Public Property Period As Integer = 10

    ''' <summary>
    ''' Backing field for Moving_Average_Look_Back. Like the candle count, the setter raises values
    ''' below 2 to 2.
    ''' </summary>
    Private _Moving_Average_Candles As Integer = 2
    <Display(Description:="Number of values to look back when determining trendline projection for the moving average. Minimum value is 2. Example a value of 2 would select the current and previous value.")>
    Property Moving_Average_Look_Back As Integer
        Set(value As Integer)
            If value < 2 Then value = 2
            _Moving_Average_Candles = value
        End Set
        Get
            Return _Moving_Average_Candles
        End Get
    End Property

    <Display(Description:="Optional value used to offset data vertically.")>
    Public Property Vertical_Offset As Decimal

#End Region

    ''' <summary>
    ''' Any property name other than Moving_Average_Type returns a rule with nothing added.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules

        Dim x As New Rules.DataFormDisplayRule
        Select Case PropertyName
            Case "Moving_Average_Type"
                ' Period is toggled according to whether MovingAverageRequiresPeriod says the
                ' chosen type needs it.
                x.AddToogleType(New List(Of String) From {"Period"}, DataHelper.MovingAverageRequiresPeriod(Me.Moving_Average_Type))
        End Select

        Return x

    End Function

End Class
