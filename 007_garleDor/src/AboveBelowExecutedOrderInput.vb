' Holds the settings for a signal that compares price against an executed order, either by price
' level (directly, through a candle metric, or from quotes only) or by time.
' GetDataFormDisplayRules reads the current When choice and turns it into lists of property names
' to show and hide, so the form offers only the settings that choice uses. The other members are
' stored values with defaults, plus a SubTitle that summarises the main choices.
#Region " Imports "

Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Attributes
Imports garleDor.Data
Imports garleDor.Indicators
Imports garleDor.Addin
Imports garleDor.Interfaces
Imports garleDor.Enums
Imports garleDor.Rules
Imports garleDor.ComponentModel

#End Region

#Region " garleDor "

#Region " Above Below Current Position Price "

#Region " Strategy Input "

''' <summary>
''' Settings object for the above/below executed order signal; Symbol, used in SubTitle, comes from
''' LocalSignalInputBase.
''' </summary>
<Serializable()> Public NotInheritable Class AboveBelowExecutedOrderInput

    Inherits LocalSignalInputBase
    Implements IGenerateDataFormDisplayRules

#Region " Signal Inclusion "

    Private _GenerateSignals As SignalOutputItem.EnumSignalMinimalTypes = SignalOutputItem.EnumSignalMinimalTypes.Buy
    <Display(Name:="Generate", Order:=-97)> Public Property GenerateSignals() As SignalOutputItem.EnumSignalMinimalTypes
        Get
            Return _GenerateSignals
        End Get
        Set(ByVal value As SignalOutputItem.EnumSignalMinimalTypes)
            _GenerateSignals = value
        End Set
    End Property

    Private _Include As SignalOutputItem.BuySellInclusionFilter = SignalOutputItem.BuySellInclusionFilter.Both
    <HideFormMember()> Public Overrides Property Include() As SignalOutputItem.BuySellInclusionFilter
        Get
            Return _Include
        End Get
        Set(ByVal value As SignalOutputItem.BuySellInclusionFilter)
            _Include = value
        End Set
    End Property

#End Region

#Region " Signal Properties "

    Private _Trigger_Price As HistoricalDataPoint.EnumPricePointType = HistoricalDataPoint.EnumPricePointType.Close
    <Display(Description:="Specifies what type of price will trigger signal.")> Public Property Trigger_Price() As HistoricalDataPoint.EnumPricePointType
        Get
            Return _Trigger_Price
        End Get
        Set(ByVal value As HistoricalDataPoint.EnumPricePointType)
            _Trigger_Price = value
        End Set
    End Property

    Private _Trigger_Price_Quotes_Only As Abstracts.CommonShared.EnumQuotePriceType = Abstracts.CommonShared.EnumQuotePriceType.Bid
    <Display(Description:="Specifies what type of price will trigger signal.")> Public Property Trigger_Price_Quotes_Only() As Abstracts.CommonShared.EnumQuotePriceType
        Get
            Return _Trigger_Price_Quotes_Only
        End Get
        Set(ByVal value As Abstracts.CommonShared.EnumQuotePriceType)
            _Trigger_Price_Quotes_Only = value
        End Set
    End Property

    ''' <summary>
    ''' Members carry explicit numbers, so reordering them does not change their numeric values.
    ''' GetDataFormDisplayRules separates the price cases from the time cases by listing members,
    ''' not by numeric range.
    ''' </summary>
    Public Enum EnumWHereAboveBelowType
        Above_Executed_Price = 0
        Below_Executed_Price = 1
        Before_Executed_Time = 2
        After_Executed_Time = 3
        Above_Candle_Metric_At_Executed_Price = 10
        Below_Candle_Metric_At_Executed_Price = 11
        Above_Executed_Price_Using_Quotes_Only = 15
        Below_Executed_Price_Using_Quotes_Only = 16
    End Enum

    <Display(Description:="Specifies the level above or below the executed price 'when' the condition is true ."), FormDisplayTrigger(), FormSeparator("Condition")> _
    Public Property [When]() As EnumWHereAboveBelowType = EnumWHereAboveBelowType.Above_Executed_Price

    <Display(Description:="Specifies the metric to use when comparing the current price to the candle when the order executed.")> Public Property Candle_Metric() As HistoricalDataPoint.EnumPricePointType = HistoricalDataPoint.EnumPricePointType.Open

    <Display(Description:="Specifies offset unit."), FormSeparator("Offset")> Public Property Offset_Unit() As EnumAmountUnit = EnumAmountUnit.Point

    <Display(Description:="Specifies the amount to offset the executed order price.")> Public Property Offset() As Decimal = 0

    ''' <summary>
    ''' Has no initializer, so it starts at 0; the display rules show it only for the executed time
    ''' cases of When.
    ''' </summary>
    <Display(Description:="Number of candles from the open to compare the order executed time against. A setting of 2, if interval was set to 15 minutes, would equate to 10AM New York Time.")> _
    Public Property Candles_From_Market_Open() As Integer


#End Region

#Region " Subtitle "

    ''' <summary>
    ''' Example: Symbol XYZ, Candle_Metric Open, When Above_Executed_Price, Offset_Unit Point and
    ''' Offset 0 give "XYZ r(Open) n(Above_Executed_Price) u(Point) t(0)"; Trim drops surrounding
    ''' whitespace.
    ''' </summary>
    Public Overrides ReadOnly Property SubTitle() As String
        Get
            Return String.Concat(Me.Symbol, String.Format(" r({0}) n({1}) u({2}) t({3})", Candle_Metric.ToString, [When].ToString, Offset_Unit.ToString, Offset)).Trim
        End Get
    End Property

#End Region

#Region " Methods "

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

#End Region

#Region " Functions "

    ''' <summary>
    ''' Builds the rule from Me.When alone, filling the HideProperties and ShowProperties lists of a
    ''' fresh DataFormDisplayRule.
    ''' </summary>
    Public Function GetDataFormDisplayRules(ByVal PropertyName As String) As DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules

        Dim Rule As New DataFormDisplayRule
        Dim ShowItems As New List(Of String)
        Dim HideItems As New List(Of String)

        ' Baseline for every case: the market-open candle count is hidden and the offset settings
        ' are shown; the time cases below flip these.
        HideItems.AddRange({"Candles_From_Market_Open"})
        ShowItems.AddRange({"Offset_Unit", "Offset"})

        Select Case Me.When

            Case EnumWHereAboveBelowType.Above_Executed_Price,
                 EnumWHereAboveBelowType.Below_Executed_Price,
                 EnumWHereAboveBelowType.Above_Candle_Metric_At_Executed_Price,
                 EnumWHereAboveBelowType.Below_Candle_Metric_At_Executed_Price,
                 EnumWHereAboveBelowType.Above_Executed_Price_Using_Quotes_Only,
                 EnumWHereAboveBelowType.Below_Executed_Price_Using_Quotes_Only

                ' Candle metric cases show Candle_Metric and Trigger_Price. Quotes-only cases show
                ' only Trigger_Price_Quotes_Only. Plain executed price cases show only
                ' Trigger_Price.
                Select Case Me.When
                    Case EnumWHereAboveBelowType.Above_Candle_Metric_At_Executed_Price, EnumWHereAboveBelowType.Below_Candle_Metric_At_Executed_Price
                        ShowItems.Add("Candle_Metric")
                        ShowItems.Add("Trigger_Price")
                        HideItems.Add("Trigger_Price_Quotes_Only")
                    Case EnumWHereAboveBelowType.Above_Executed_Price_Using_Quotes_Only, EnumWHereAboveBelowType.Below_Executed_Price_Using_Quotes_Only
                        HideItems.Add("Candle_Metric")
                        HideItems.Add("Trigger_Price")
                        ShowItems.Add("Trigger_Price_Quotes_Only")
                    Case Else
                        HideItems.Add("Candle_Metric")
                        ShowItems.Add("Trigger_Price")
                        HideItems.Add("Trigger_Price_Quotes_Only")
                End Select

                Rule.HideProperties.AddRange(HideItems)
                Rule.ShowProperties.AddRange(ShowItems)


            ' For the time cases the two lists are applied the other way round. ShowItems, with
            ' the price settings just added, is hidden, and HideItems is shown. So
            ' Candles_From_Market_Open becomes visible, while Offset_Unit, Offset, Candle_Metric
            ' and both trigger price settings are hidden.
            Case EnumWHereAboveBelowType.Before_Executed_Time, EnumWHereAboveBelowType.After_Executed_Time
                ShowItems.Add("Candle_Metric")
                ShowItems.Add("Trigger_Price")
                ShowItems.Add("Trigger_Price")
                ShowItems.Add("Trigger_Price_Quotes_Only")
                Rule.HideProperties.AddRange(ShowItems)
                Rule.ShowProperties.AddRange(HideItems)

        End Select

        ' If When holds a value outside both listed groups, neither branch runs and the rule comes
        ' back with empty lists.
        Return Rule

    End Function

#End Region

End Class

#End Region

#End Region

#End Region
