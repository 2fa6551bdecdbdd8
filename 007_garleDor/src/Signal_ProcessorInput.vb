Imports System.ComponentModel.DataAnnotations
Imports garleDor.Attributes
Imports garleDor.Enums

''' <summary>
''' These are settings for the signal processor: a window over the history, a From point, a To point
''' and a difference point, each chosen by candle type, price source and how many candles back from
''' the current one.
''' </summary>
<Serializable>
Public NotInheritable Class Signal_ProcessorInput : Inherits LocalSignalInputBase
    Implements Interfaces.IGenerateDataFormDisplayRules, Interfaces.IHistoricalDataWindowSelection
    ''' <summary>
    ''' This enum is declared As Integer with From_Current_Data_Point first, so it has value 0 and
    ''' is the default for a new instance.
    ''' </summary>
    Enum EnumDifference_Central_Type As Integer
        From_Current_Data_Point
        From_First
        From_last
        From_Zero
    End Enum
    Private _Selection_Size As Integer
    ''' <summary>
    ''' Specifies ending position of historical candle selection. Zero denotes select all candles.
    ''' </summary>
    <FormSeparatorAttribute("Data Source Sizing & Selection")>
    <Display(Description:="Specifies ending position of historical candle selection. Zero denotes select all candles.")>
    Public Property Selection_Window_Size As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Window_Size
        Get
            Return _Selection_Size
        End Get
        Set(value As Integer)
            ' A negative size is clamped to zero instead of being rejected, and zero means all
            ' candles are selected.
            If value < 0 Then value = 0
            _Selection_Size = value
        End Set
    End Property

    Private _Selection_Shift As Integer
    ''' <summary>
    ''' Specifies what data point to stop the selection data.Zero denotes that the selection ends on the current point.
    ''' </summary>
    Public Property Selection_Shift As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Shift
        Get
            Return _Selection_Shift
        End Get
        Set(value As Integer)
            ' The same clamp applies here: a negative shift becomes zero, so the selection ends on
            ' the current point.
            If value < 0 Then value = 0
            _Selection_Shift = value
        End Set
    End Property

    ''' <summary>
    ''' A new instance calculates the final difference with an EMA unless this is changed.
    ''' </summary>
    Private _Average_Type As EnumMathAverageType = EnumMathAverageType.EMA
    ''' <summary>
    ''' Specifies the method used to calculate the final difference value.
    ''' </summary>
    <Display(Description:="Specifies the method used to calculate the final difference value.")>
    <FormSeparatorAttribute("Observation Methods")>
    Public Property Average_Type As EnumMathAverageType
        Get
            Return _Average_Type
        End Get
        Set(value As EnumMathAverageType)
            _Average_Type = value
        End Set
    End Property

    Private _From_Point_Type As DataHelper.BullBearBehavior3OptionAny
    ''' <summary>
    ''' Specifies the type of candle to use as the 'From point'.
    ''' </summary>
    <Display(Description:="Specifies the type of candle to use as the 'From point'.")>
    <FormSeparatorAttribute>
    Public Property From_Point_Type As DataHelper.BullBearBehavior3OptionAny
        Get
            Return _From_Point_Type
        End Get
        Set(value As DataHelper.BullBearBehavior3OptionAny)
            _From_Point_Type = value
        End Set
    End Property

    Private _From_Point_Value_Source As garleDor.Data.HistoricalDataPoint.EnumPricePointType = Global.garleDor.Data.HistoricalDataPoint.EnumPricePointType.Close
    ''' <summary>
    ''' Specifies the source of value to extract from the 'From point'.
    ''' </summary>
    <Display(Description:="Specifies the source of value to extract from the 'From point'.")>
    Public Property From_Point_Value_Source As garleDor.Data.HistoricalDataPoint.EnumPricePointType
        Get
            Return _From_Point_Value_Source
        End Get
        Set(value As garleDor.Data.HistoricalDataPoint.EnumPricePointType)
            _From_Point_Value_Source = value
        End Set
    End Property

    ''' <summary>
    ''' With the default of 1 here and 0 for the To index, a new instance compares the previous
    ''' candle's Close with the current candle's Current value.
    ''' </summary>
    Private _From_Point_Value_Index As Integer = 1
    ''' <summary>
    ''' Specifies the index of the candle to select from the current data point. 0 Zero denotes the current point, while 1 denotes the point previous.
    ''' </summary>
    <Display(Description:="Specifies the index of the candle to select from the current data point. 0 Zero denotes the current point, while 1 denotes the point previous.")>
    Public Property From_Point_Value_Index As Integer
        Get
            Return _From_Point_Value_Index
        End Get
        Set(value As Integer)
            ' Unlike the selection settings, this value is not clamped, so a negative index is
            ' stored as given. The same holds for the To and difference indices.
            _From_Point_Value_Index = value
        End Set
    End Property

    Private _To_Point_Type As DataHelper.BullBearBehavior3OptionAny
    ''' <summary>
    ''' Specifies the type of candle to use as the 'To point'.
    ''' </summary>
    <Display(Description:="Specifies the type of candle to use as the 'To point'.")>
    <FormSeparatorAttribute>
    Public Property To_Point_Type As DataHelper.BullBearBehavior3OptionAny
        Get
            Return _To_Point_Type
        End Get
        Set(value As DataHelper.BullBearBehavior3OptionAny)
            _To_Point_Type = value
        End Set
    End Property

    Private _To_Point_Value_Source As garleDor.Data.HistoricalDataPoint.EnumPricePointType = Data.HistoricalDataPoint.EnumPricePointType.Current
    ''' <summary>
    ''' Specifies the source of value to extract from the 'To point'.
    ''' </summary>
    <Display(Description:="Specifies the source of value to extract from the 'To point'.")>
    Public Property To_Point_Value_Source As garleDor.Data.HistoricalDataPoint.EnumPricePointType
        Get
            Return _To_Point_Value_Source
        End Get
        Set(value As garleDor.Data.HistoricalDataPoint.EnumPricePointType)
            _To_Point_Value_Source = value
        End Set
    End Property

    Private _To_Point_Value_Index As Integer = 0
    ''' <summary>
    ''' Specifies the index of the candle to select from the current data point. 0 Zero denotes the current point, while 1 denotes the point previous.
    ''' </summary>
    <Display(Description:="Specifies the index of the candle to select from the current data point. 0 Zero denotes the current point, while 1 denotes the point previous.")>
    Public Property To_Point_Value_Index As Integer
        Get
            Return _To_Point_Value_Index
        End Get
        Set(value As Integer)
            _To_Point_Value_Index = value
        End Set
    End Property

    Private _Difference_Central_Type As EnumDifference_Central_Type
    ''' <summary>
    ''' Specifies the type of candle to base the calculation.
    ''' </summary>
    <Display(Description:="Specifies the type of candle to base the calculation.")>
    <FormSeparatorAttribute>
    Public Property Difference_Central_Type As EnumDifference_Central_Type
        Get
            Return _Difference_Central_Type
        End Get
        Set(value As EnumDifference_Central_Type)
            _Difference_Central_Type = value
        End Set
    End Property

    ''' <summary>
    ''' This value is paired with Difference_Point_Value_Index, and both are governed by the display
    ''' rule below.
    ''' </summary>
    Private _Difference_Point_Value_Source As garleDor.Data.HistoricalDataPoint.EnumPricePointType = Global.garleDor.Data.HistoricalDataPoint.EnumPricePointType.Close
    ''' <summary>
    ''' Specifies the source of value to extract from the 'To point'.
    ''' </summary>
    <Display(Description:="Specifies the source of value to extract from the 'To point'.")>
    Public Property Difference_Point_Value_Source As garleDor.Data.HistoricalDataPoint.EnumPricePointType
        Get
            Return _Difference_Point_Value_Source
        End Get
        Set(value As garleDor.Data.HistoricalDataPoint.EnumPricePointType)
            _Difference_Point_Value_Source = value
        End Set
    End Property

    Private _Difference_Point_Value_Index As Integer
    ''' <summary>
    ''' Specifies the index of the candle to select from the current data point. 0 Zero denotes the current point, while 1 denotes the point previous.
    ''' </summary>
    <Display(Description:="Specifies the index of the candle to select from the current data point. 0 Zero denotes the current point, while 1 denotes the point previous.")>
    Public Property Difference_Point_Value_Index As Integer
        Get
            Return _Difference_Point_Value_Index
        End Get
        Set(value As Integer)
            _Difference_Point_Value_Index = value
        End Set
    End Property

    ''' <summary>
    ''' The default of one leaves the difference unscaled. No range is enforced, so a zero or
    ''' negative factor is stored as given.
    ''' </summary>
    Private _Difference_Factor As Decimal = Decimal.One
    ''' <summary>
    ''' Multiplier of the difference value.
    ''' </summary>
    <Display(Description:="Multiplier of the difference value.")>
    Public Property Difference_Factor As Decimal
        Get
            Return _Difference_Factor
        End Get
        Set(value As Decimal)
            _Difference_Factor = value
        End Set
    End Property

    Private _Period_Color As New Windows.Media.Pen(New Windows.Media.SolidColorBrush(Windows.Media.Colors.Black), 1)
    ''' <summary>
    ''' Specifies the color of the data points.
    ''' </summary>
    <FormSeparatorAttribute>
    <Display(Name:="Pen Color", Order:=1000)>
    Public Property Period_Color As Windows.Media.Pen
        Get
            Return _Period_Color
        End Get
        Set(value As Windows.Media.Pen)
            _Period_Color = value
        End Set
    End Property

    ''' <summary>
    ''' Overloads shadows the base member of the same name and keeps it off the form.
    ''' </summary>
    <HideFormMemberAttribute>
    Public Overloads Property Flag_Color As Windows.Media.Color

    ''' <summary>
    ''' PropertyName is not read. The same rules come back for every property, built from the
    ''' current Difference_Central_Type, so they must be fetched again after that setting changes.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim ret As New Rules.DataFormDisplayRule()

        ' Both difference-point fields toggle on the same condition, that the central type is
        ' From_Current_Data_Point. With the default enum value, that condition holds.
        ret.AddToogleType(NameOf(Difference_Point_Value_Index), Difference_Central_Type = EnumDifference_Central_Type.From_Current_Data_Point)
        ret.AddToogleType(NameOf(Difference_Point_Value_Source), Difference_Central_Type = EnumDifference_Central_Type.From_Current_Data_Point)

        Return ret
    End Function
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function


End Class
