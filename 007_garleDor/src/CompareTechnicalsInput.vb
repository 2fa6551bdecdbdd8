Imports System.ComponentModel.DataAnnotations

<Serializable>
Public NotInheritable Class CompareTechnicalsInput
    Inherits GenericTechincalInput
    Implements Interfaces.ISignalOptions
    Implements Interfaces.ICreateCustomDataFormList

    ''' <summary>
    ''' Specifies the method used when comparing unrelated data sources. Percentage based scales data points
    ''' between 1 and 0. Range bound real numbers scales data points between 1 and -1 maintaining positive and
    ''' negative attributes.
    ''' </summary>
    <Display(Description:="Specifies the method used when comparing unrelated data sources. Percentage based scales data points between 1 and 0. Range bound real numbers scales data points between 1 and -1 maintaining positive and negative attributes.")>
    Public Overloads Property Compare_Unrelated_Method As EnumUnrelatedMethod = EnumUnrelatedMethod.Use_Percentages
    ''' <summary>
    ''' GetData reads this only when Past_Data_Source and Current_Data_Source differ.
    ''' Use_Percentages calls NormalizeDataValuesToHighLowPCT and Use_Range_Bound_Real_Numbers calls
    ''' NormalizeDataValuesToFixedReal. Any other value leaves both series unscaled.
    ''' </summary>
    Public Enum EnumUnrelatedMethod
        Use_Percentages = 0
        Use_Range_Bound_Real_Numbers = 1
    End Enum

    Public Property Include As Addin.SignalOutputItem.BuySellInclusionFilter Implements Interfaces.ISignalOptions.Include

    ''' <summary>
    ''' Reverses the result of the signal. Indicators returning buy signals will return sell, sells will return buy.
    ''' </summary>
    Public Property Invert_Signals As Boolean Implements Interfaces.ISignalOptions.Invert_Signals

    ''' <summary>
    ''' Normalizes high and low values as well as signal values to +1 and -1 maintaining positive and negative attributes.
    ''' </summary>
    Public Property Normalize_Signal As Boolean Implements Interfaces.ISignalOptions.Normalize_Signal

    ''' <summary>
    ''' Not used in this indicator
    ''' </summary>
    <Attributes.HidesAtChartConfiguration()>
    <Attributes.HidesAtConditionConfiguration()>
    Public Overrides Property Offset As Decimal = 0

    ''' <summary>
    ''' Not used in this indicator
    ''' </summary>
    <Attributes.HidesAtChartConfiguration()>
    <Attributes.HidesAtConditionConfiguration()>
    Public Overrides Property Period As Integer = 0

    ''' <summary>
    ''' Symbol to use for data source. If left empty a default symbol will be used per chart, order,etc.
    ''' </summary>
    <Display(Description:="Symbol to use for data source. If left empty a default symbol will be used per chart, order,etc.")>
    <Attributes.FormSeparator("Current")>
    Public Overloads Property Current_Data_Symbol As String

    ''' <summary>
    ''' Specifies the data point source
    ''' </summary>
    <Display(Description:="Specifies the data point source")>
    <Attributes.GeneratesCustomListOnDataForm()>
    Public Overloads Property Current_Data_Source As String = "Wma.Sma"
    ''' <summary>
    ''' Passed with Current_Data_Source to GetDataFromAddin to build the current series.
    ''' </summary>
    Public Overloads Property Current_Data_Period As Integer = 10

    ''' <summary>
    ''' Symbol to use for data source. If left empty a default symbol will be used per chart, order,etc.
    ''' </summary>
    <Display(Description:="Symbol to use for data source. If left empty a default symbol will be used per chart, order,etc.")>
    <Attributes.FormSeparator("Past")>
    Public Overloads Property Past_Data_Symbol As String

    ''' <summary>
    ''' Specifies the data point source.
    ''' </summary>
    <Display(Description:="Specifies the data point source.")>
    <Attributes.GeneratesCustomListOnDataForm()>
    Public Overloads Property Past_Data_Source As String = "Wma.Sma"
    ''' <summary>
    ''' Passed with Past_Data_Source to GetDataFromAddin to build the past series.
    ''' </summary>
    Public Overloads Property Past_Data_Period As Integer = 10

    Private _Look_Back As Integer = 0

    ''' <summary>
    ''' Number of candles to use when determining the value of the past data point. Minimum value is 0.
    ''' </summary>
    <Display(Description:="Number of candles to use when determining the value of the past data point. Minimum value is 0.")>
    Public Overloads Property Look_Back As Integer
        Get
            Return _Look_Back
        End Get
        Set(ByVal value As Integer)
            ' Negative values are stored as 0. At 0, CompareValues compares each point with the
            ' past point on the same date.
            If value < 0 Then value = 0
            _Look_Back = value
        End Set
    End Property


    ''' <summary>
    ''' PropertyName is never read, so both source lists are the same. Only addins that chart one
    ''' series are offered, because GetData compares only the first output series. Each key has the
    ''' form value.Tag, the same dotted form as the default "Wma.Sma".
    ''' </summary>
    Public Function GetCustomDataFormList(PropertyName As String) As List(Of KeyValuePair(Of String, String)) Implements Interfaces.ICreateCustomDataFormList.GetCustomDataFormList
        Dim out As New List(Of KeyValuePair(Of String, String))

        Dim lst = DataHelper.GetAllAddins(Addin.AddinClassInfo.EnumAddinType.Condition)
        lst.Where(Function(a) a.Key.ChartsMultipleSeries = False).ToList.ForEach(Sub(i) out.Add(New KeyValuePair(Of String, String)(i.Value & "." & i.Key.Tag, i.Key.Title)))

        Return out
    End Function

    ''' <summary>
    ''' Not used in this indicator
    ''' </summary>
    <Attributes.HidesAtChartConfiguration()>
    <Attributes.HidesAtConditionConfiguration()>
    Public Overrides Property Period_Color As Windows.Media.Pen

    ''' <summary>
    ''' Passed through ISignalOptions; nothing here reads it.
    ''' </summary>
    Public Property Flag_Color As Windows.Media.Color = Windows.Media.Colors.AliceBlue Implements Interfaces.ISignalOptions.Flag_Color

    Public Overrides Function IsValid() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' In VB an empty string equals Nothing, so an empty symbol also falls back to Me.Symbol. A
    ''' dotted source shows only the text after the first dot, for example "Wma.Sma" shows "Sma".
    ''' </summary>
    Private Function GetTitle(symbol As String, source As String, period As String) As String
        Return String.Format("{0} - {1}, {2}",
                             If(symbol = Nothing, Me.Symbol, symbol),
                             If(source.Contains("."), source.Split(".")(1), source),
                             period)
    End Function


    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' The look-back is joined to the past title before formatting, so it appears inside
            ' p(). With symbol ABC and the defaults this gives "ABC c(ABC - Sma, 10) p(ABC - Sma,
            ' 10, 0)".
            Return (Me.Symbol & String.Format(" c({0}) p({1})", GetTitle(Current_Data_Symbol, Current_Data_Source, Current_Data_Period), GetTitle(Past_Data_Symbol, Past_Data_Source, Past_Data_Period) & ", " & Look_Back)).Trim
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function
End Class
