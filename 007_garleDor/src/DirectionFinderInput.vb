' Holds the settings for a direction-finding quote signal and tells the data form which of them to
' show. The baseline settings choose the signal, how the reference price is pinned, the direction
' wanted and the current price to compare. The candle settings choose which historical candle and
' price point pin the price, and the ATR settings size the move needed to count as up or down.
' GetDataFormDisplayRules is called with the name of a changed property and returns which related
' properties to hide or show, so only the settings that apply to the current choices are visible.
Imports garleDor.Abstracts
Imports garleDor.Enums
Imports garleDor.Data


<Serializable>
Public NotInheritable Class DirectionFinderInput
    Inherits garleDor.Addin.QuoteSignalInput
    Implements Interfaces.IGenerateDataFormDisplayRules

#Region "Signal"

    <Attributes.FormSeparatorAttribute("Baseline Criteria")>
    <System.ComponentModel.DataAnnotations.Display(Description:="")>
    Public Property Signals As Addin.SignalOutputItem.EnumSignalType = Addin.SignalOutputItem.EnumSignalType.BUY

    <System.ComponentModel.DataAnnotations.Display(Description:="Defines how the price is pinned( initiated from ) to determine price direction.")>
    Public Property Price_Pin_Source As EnumPinSource

    <System.ComponentModel.DataAnnotations.Display(Description:="")>
    Public Property [When] As EnumDirection

    <Attributes.FormDisplayTrigger()>
    <System.ComponentModel.DataAnnotations.Display(Name:="Price Type", Description:="Defines the price to determine the direction relative to 'Price Pin Source'.")>
    Public Property CurrentPriceSource As CommonShared.EnumQuotePriceType


    <Attributes.FormSeparatorAttribute("Candle Details")>
    <System.ComponentModel.DataAnnotations.Display(Description:="")>
    Public Property Candle_Metric As HistoricalDataPoint.EnumPricePointType


    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies starting position of historical candle selection. Zero denotes current candle, while 3 equals 3 candles in the past.")>
    Public Property Candle_Offset As Integer = 1


    ''' <summary>
    ''' Bar interval and time span of the history the pinning candle is taken from; these appear
    ''' with the other candle settings only when pinning uses a candle metric.
    ''' </summary>
    Public Property Candle_Interval As HistQuoteDataBaseRequest.EnumBarInterval = HistQuoteDataBaseRequest.EnumBarInterval.OneHour
    Public Property Candle_TimeSpan As HistQuoteDataBaseRequest.EnumBarTimeSpan

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' The title is assembled from the setting values by the base class rather than written
            ' out here.
            Return GetAutoInputTitle()
        End Get
    End Property

    Public Enum EnumDirection
        Up
        Down
    End Enum

    ''' <summary>
    ''' Candle_Metric pins the price to a point of a historical candle; choosing
    ''' Dynamic_Last_High_Low_Price hides all four candle settings in the form.
    ''' </summary>
    Public Enum EnumPinSource
        Candle_Metric
        Dynamic_Last_High_Low_Price
    End Enum

#End Region

#Region "ATR"

    ''' <summary>
    ''' Absolute_Size uses ATR_Absolute_Size as a fixed move size; any other choice relies on the
    ''' ATR factor, limits, type, calculation method and history settings instead, and the form
    ''' shows whichever group applies.
    ''' </summary>
    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the method used to determine the direction size movement threshold.")>
    <Attributes.FormDisplayTrigger()>
    <Attributes.FormSeparatorAttribute("ATR Details")>
    Public Property ATR_Size_Selection_Method As EnumATRBasedContraintSelection = EnumATRBasedContraintSelection.Average_True_Range


    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the method used to calculate the value.")>
    Public Property ATR_Calculation_Method As EnumMathAverageType

    Private _ATR_Factor As Decimal = 1
    <System.ComponentModel.DataAnnotations.Display(Description:="Amount to adjust the ATR value by. Example : if you wanted size to be half of ATR use .5.")>
    Public Property ATR_Factor As Decimal
        Get
            Return _ATR_Factor
        End Get
        Set(value As Decimal)
            ' Negative factors are raised to 0; a factor of 0.5 halves the ATR value and 2 doubles
            ' it.
            If value < 0 Then value = 0.0
            _ATR_Factor = value
        End Set
    End Property

    <System.ComponentModel.DataAnnotations.Display(Description:="In money terms, defines the size of move required to constitute an UP or DOWN movement.")>
    Public Property ATR_Absolute_Size As Decimal = 0.2


    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the minimum size when using dynamic sizing such as Average True Range.")>
    Public Property ATR_Minimum_Size As Decimal


    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the maximum size when using dynamic sizing such as Average True Range.")>
    Public Property ATR_Maximum_Size As Decimal

    <System.ComponentModel.DataAnnotations.Display(Description:="CH = Current High , PL = Previous Low , CL = Current Low , PC = Previous Close")>
    Public Property ATR_Type As HistoricalDataPoint.EnumTrueRangeType = HistoricalDataPoint.EnumTrueRangeType.Standard

    ''' <summary>
    ''' Interval and span of the history the ATR is computed over, kept separate from the candle
    ''' history settings.
    ''' </summary>
    Public Property ATR_Interval As HistQuoteDataBaseRequest.EnumBarInterval = HistQuoteDataBaseRequest.EnumBarInterval.OneHour
    Public Property ATR_TimeSpan As HistQuoteDataBaseRequest.EnumBarTimeSpan

#End Region


    Public Overrides Function IsValid() As Boolean
        ' Errors is cleared first so messages from an earlier validation do not linger after the
        ' base check runs.
        Errors.Clear()
        Return MyBase.IsValid
    End Function

    ''' <summary>
    ''' Any property name not handled below returns an empty rule, so the form hides and shows
    ''' nothing for it.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim n As New Rules.DataFormDisplayRule
        Dim HidePropertyList As New List(Of String)
        Dim ShowPropertyList As New List(Of String)


        Select Case PropertyName
            Case NameOf(ATR_Size_Selection_Method)
                ShowPropertyList.AddRange({NameOf(ATR_Absolute_Size)})
                HidePropertyList.AddRange({NameOf(ATR_Factor), NameOf(ATR_Interval), NameOf(ATR_Maximum_Size), NameOf(ATR_Minimum_Size),
                                           NameOf(ATR_Calculation_Method), NameOf(ATR_TimeSpan), NameOf(ATR_Type)})

                ' The two lists swap roles: Absolute_Size hides the seven dynamic ATR settings and
                ' shows ATR_Absolute_Size, while every other method shows those seven and hides
                ' the absolute size.
                Select Case ATR_Size_Selection_Method
                    Case EnumATRBasedContraintSelection.Absolute_Size
                        n.HideProperties.AddRange(HidePropertyList)
                        n.ShowProperties.AddRange(ShowPropertyList)
                    Case Else
                        n.HideProperties.AddRange(ShowPropertyList)
                        n.ShowProperties.AddRange(HidePropertyList)
                End Select

            Case NameOf(Price_Pin_Source)

                HidePropertyList.AddRange({NameOf(Candle_Interval), NameOf(Candle_TimeSpan), NameOf(Candle_Metric), NameOf(Candle_Offset)})
                ' The four candle settings are toggled together by whether pinning uses
                ' Candle_Metric, so Dynamic_Last_High_Low_Price passes False for all of them.
                Dim bShow As Boolean = Price_Pin_Source = EnumPinSource.Candle_Metric
                n.AddToogleType(HidePropertyList, bShow)

        End Select

        Return n
    End Function
End Class
