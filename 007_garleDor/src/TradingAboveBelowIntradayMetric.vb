' Quote signal that fires when a symbol's current price sits above or below a chosen intraday
' metric shifted by an offset. The input class holds the price type, offset, offset unit,
' condition, metric and the signal to emit, and it builds a one-line subtitle from them. The
' add-in's GetData validates the input, reads the symbol's quote, derives a trigger price and
' compares the current price with it. The result starts as Hold and changes only when the
' comparison holds.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.API
Imports garleDor.Addin
Imports garleDor.Attributes
Imports garleDor.Data

#Region "Input"

<Serializable()>
Public NotInheritable Class TradingAboveBelowIntradayMetricInput
    Inherits QuoteSignalInput

    <Display(Description:="Specifies what type of price will trigger.")>
    Public Property Price_Type As Abstracts.CommonShared.EnumQuotePriceType = Abstracts.CommonShared.EnumQuotePriceType.Last

    <Display(Description:="Amount to offset from target value. Positive and negative numbers are valid")>
    Public Property Offset As Decimal

    <Display(Description:="Specifies offset unit.")>
    Public Property Offset_Unit As Enums.EnumAmountUnit = Enums.EnumAmountUnit.Value
    <FormSeparator()>
    <Display(Description:="Specifies the type of signal to emit when trading above or below selected intraday metric.")>
    Public Property Signals As Addin.SignalOutputItem.EnumSignalType = Addin.SignalOutputItem.EnumSignalType.Buy

    <Display(Description:="Specifies the type of condition to observe.")>
    Public Property Condition As DataHelper.EnumLevelAboveBelowType


    <Display(Description:="Specifies the type of signal to emit when trading below previous close.")>
    Public Property Intraday_Metric As DataHelper.EnumIntradayMetrics = DataHelper.EnumIntradayMetrics.Open

    <Bindable(False)>
    Public Overrides Property Symbol As String

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' Formats the settings as text in this order: symbol, price type, condition, metric,
            ' "+ offset", a % sign when the unit is a percentage, then the signal. Trim removes
            ' the trailing space.
            Dim s As String = $"{Symbol} {DataHelper.EnumToTitle(Price_Type)} {DataHelper.EnumToTitle(Condition)} {DataHelper.EnumToTitle(Intraday_Metric)} + {Offset}  {If(Offset_Unit = Enums.EnumAmountUnit.Percentage, "%", "")} {DataHelper.EnumToTitle(Signals)} "
            Return s.Trim
        End Get
    End Property
End Class

#End Region
#Region "Addin"
<Serializable()>
Public NotInheritable Class TradingAboveBelowIntradayMetric
    Inherits QuoteSignalBase

    Public Sub New()
    End Sub

    Private _AddinClassInfo As AddinClassInfo
    ''' <summary>
    ''' Metadata is created once on first read and cached in the field above.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            If _AddinClassInfo Is Nothing Then
                _AddinClassInfo = New AddinClassInfo()
                With _AddinClassInfo
                    .Title = "[i] Trading Above / Below Previous Intraday Metric"
                    .Description = "Signals buy / sell when trading above or below selected intraday metric."
                    .UniqueGUID = "61BD3DAD-2E97-42A9-9C4F-BC45BF23880F"
                    .AddinType = AddinClassInfo.EnumAddinType.TechnicalSignal
                    .Released = #10/3/2015#
                    .Version = "1.0.0.0"
                    .QuickInfoURL = "http://www.garledor.example/DataWarehouse/Help/Manual/05_Working_With_garleDor/_Strategies/Strategy_Reference/_Quote_Signals/20_Trading_Above_Below_Intraday_Metric.htm"
                End With
            End If
            Return _AddinClassInfo
        End Get
    End Property

    Public Function [GetData](e As TradingAboveBelowIntradayMetricInput) As QuoteSignalOutput
        Dim o As New QuoteSignalOutput
        o.Data.SignalType = SignalOutputItem.EnumSignalType.Hold
        If Not e.IsValid() Then
            o.Errors.Clear()
            o.Errors.Add(e.Errors)
            ' This ensures an error message exists even when IsValid fails without recording one.
            If Not o.Errors.HasErrors Then o.Errors.Add("Check input")
            Return o
        End If
        Dim symbolQuote As Quote = e.garleDor.Data.Quote(e.Symbol)
        ' ETF quotes are accepted when any data is ready, while every other quote type needs
        ' IsDataReady.
        If symbolQuote.IsDataReady OrElse (symbolQuote.type = Quote.Enumtype.ETF AndAlso symbolQuote.IsAnyDataReady) Then
            Dim Intraday_Metric As Decimal = DataHelper.GetIntradayMetric(e.Intraday_Metric, symbolQuote)
            ' A metric of zero or below leaves the signal at Hold without adding an error.
            If Intraday_Metric > 0 Then
                ' Add offset to define trigger price
                Intraday_Metric += MarketMath.GetOffsetPrice(Intraday_Metric, e.Offset, e.Offset_Unit, symbolQuote)
                ' Price_Type selects which price from the same quote is compared against the
                ' trigger.
                Dim Price As Decimal = symbolQuote.GetPriceFromPriceType(e.Price_Type)
                ' IsABoveOrBelow decides from Condition, the trigger and the price; when it
                ' returns true, the configured signal replaces Hold.
                If DataHelper.IsABoveOrBelow(e.Condition, Intraday_Metric, Price) Then
                    o.Data.SignalType = e.Signals
                End If
            End If
        Else
            o.Errors.Add("Data not ready!")
        End If
        Return o
    End Function

End Class
#End Region
