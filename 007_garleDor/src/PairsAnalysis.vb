' Compares how two assets' prices move, bar by bar. PairsAnalysisInput holds the two symbols,
' their pens, and the options that pick the pin point, the offset and the order of subtraction. It
' also checks that a second symbol is given. PairsAnalysis.GetData hands the input to
' GetDataShared, which validates it and loads an OHLC chain for each symbol from the chart start
' date at the input's interval. Once both chains are ready, it emits two series: the difference
' between the assets' percentage changes, and asset 1's compare price. Bars of the two chains are
' paired by index, and output dates come from asset 1's chain.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Attributes
Imports garleDor.Enums

Public Class PairsAnalysisInput
    Inherits Addin.SignalInput
    ''' <summary>
    ''' Chooses the reference for each bar's percentage change: either the first bar's open price
    ''' for the whole chain, or the previous bar's compare price.
    ''' </summary>
    Enum EnumPinFrom
        Relative_to_Open
        Relative_to_Previous_Candle
    End Enum
    ''' <summary>
    ''' Symbol_1_Data turns the percentage difference back into a price level around asset 1's
    ''' compare price, while Zero leaves it as a raw percentage difference centred on zero.
    ''' </summary>
    Enum EnumOffsetType
        Symbol_1_Data
        Zero
    End Enum
    ''' <summary>
    ''' Sets the order in which the two assets' percentage changes are subtracted, so switching it
    ''' flips the sign of the difference.
    ''' </summary>
    Enum EnumCalcMethod
        Asset_1_Minus_Asset_2
        Asset_2_Minus_Asset_1
    End Enum
    ''' <summary>
    ''' Time_Span and Interval are hidden from the form, but GetDataShared still passes Interval to
    ''' both OHLC requests.
    ''' </summary>
    <HideFormMemberAttribute>
    Public Overrides Property Time_Span As garleDor.Data.HistQuoteDataBaseRequest.EnumBarTimeSpan
    <HideFormMemberAttribute>
    Public Overrides Property Interval As garleDor.Data.HistQuoteDataBaseRequest.EnumBarInterval
    ''' <summary>
    ''' Represents the first asset within the pair analysis. If left empty this asset will be the default.
    ''' </summary>
    <FormSeparatorAttribute("Asset #1")>
    <[Display](Description:="Represents the first asset within the pair analysis. If left empty this asset will be the default.", Order:=-1000)>
    Public Property Symbol_1 As String
        Get
            ' Symbol_1 is a renamed view of the hidden Symbol property, so reading or writing
            ' either one touches the same value.
            Return Symbol
        End Get
        Set(value As String)
            Symbol = value
        End Set
    End Property
    ''' <summary>
    ''' GetDataShared assigns this pen to the base-values series, which is the second output chain.
    ''' </summary>
    <[Display](Order:=-1000)>
    Public Property Period_Color_1 As Windows.media.Pen = New Windows.Media.Pen(New Windows.Media.SolidColorBrush(Windows.Media.Colors.DarkKhaki), 2)

    ''' <summary>
    ''' Represents the second asset within the pair analysis. If left empty this will result in an error.
    ''' </summary>
    <FormSeparatorAttribute("Asset #2")>
    <[Display](Description:="Represents the second asset within the pair analysis. If left empty this will result in an error.", Order:=-1000)>
    Public Property Symbol_2 As String

    ''' <summary>
    ''' GetDataShared assigns this pen to the percentage difference series, which is the first
    ''' output chain.
    ''' </summary>
    <[Display](Order:=-1000)>
    Public Property Period_Color_2 As Windows.media.Pen = New Windows.Media.Pen(New Windows.Media.SolidColorBrush(Windows.Media.Colors.Chocolate), 2)
    ''' <summary>
    ''' Overloads shadows the base Flag_Color, and the attribute keeps it off the form.
    ''' </summary>
    <HideFormMemberAttribute>
    Public Overloads Property Flag_Color As Windows.Media.Color
    <FormSeparatorAttribute("Pairs Analysis Details")>
    <[Display](Description:="Specifies where to calculate the percentage change from.", Order:=-900)>
    Public Property Pin_From As EnumPinFrom

    <[Display](Order:=-900)>
    Public Overridable Property Offset_Type As EnumOffsetType
    <[Display](Description:="Specifies how asset prices are compared to determine percentage difference.", Order:=-900)>
    Public Property Calculation_Method As EnumCalcMethod

    <[Display](Description:="Specifies how prices are compared.", Order:=-900)>
    Public Property Compare_Price As Global.garleDor.Data.HistoricalDataPoint.EnumPricePointType = Global.garleDor.Data.HistoricalDataPoint.EnumPricePointType.Close
    <HideFormMemberAttribute>
    Public Overrides Property Symbol As String
    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return GetAutoInputTitle()
        End Get
    End Property
    ''' <summary>
    ''' Only Symbol_2 is checked. Errors is cleared first, so a repeated call reports only the
    ''' current state.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        Errors.Clear()
        If String.IsNullOrEmpty(Symbol_2) Then Errors.Add("Symbol 2 is empty.")

        Return Not Errors.HasErrors
    End Function
End Class
Public NotInheritable Class PairsAnalysis : Inherits Addin.TechnicalBase
    Private _AddinInfo As Addin.AddinClassInfo
    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            ' The info object is built on first access and cached in _AddinInfo for every later
            ' read.
            If _AddinInfo Is Nothing Then
                _AddinInfo = New Addin.AddinClassInfo() With {
                .Title = "[i] Pairs Analysis",
                .Description = "Provides visual price comparison between assets as percentage change and difference values.",
                .UniqueGUID = "2D295119-3C8F-4D9B-BCAA-2A3AD54545E8",
                .Tag = "",
                .UpdateURLFolder = "http://www.vendor.example/Install/AppFiles/",
                .ChartType = Addin.AddinClassInfo.EnumChartType.ExternalCharts,
                .AddinType = Addin.AddinClassInfo.EnumAddinType.Tool,
                .Released = New DateTime(2017, 10, 3),
                .Version = "1.0"
                }
            End If
            Return _AddinInfo
        End Get
    End Property

    Public Function GetData(ByVal e As PairsAnalysisInput) As garleDor.Addin.TechnicalOutput
        ' Delegates to GetDataShared, which uses only the input passed to it and no instance
        ' state.
        Return GetDataShared(e)
    End Function
    Friend Shared Function GetDataShared(ByVal e As PairsAnalysisInput) As garleDor.Addin.TechnicalOutput
        ' Declared outside the loops and overwritten on each processed bar. AssetBase always holds
        ' asset 1's compare price for the current bar.
        Dim PriceDifference, AssetBase As Decimal
        Dim ret As New garleDor.Addin.TechnicalOutput
        ' An invalid input returns an output that carries only the input's errors and no data
        ' chains.
        If Not e.IsValid Then
            ret.Errors.Add(e.Errors)
            Return ret
        End If
        ' Both chains start at the chart start date with the same interval. The loops read Chain2
        ' at the same indexes as Chain1, so bars are matched by position, not by date.
        Dim Chain1 As garleDor.Data.HistoricalDataPointChain = e.garleDor.Data.OHLC(e.Symbol_1, e.Interval, e.Chart_DateStart)
        Dim Chain2 As garleDor.Data.HistoricalDataPointChain = e.garleDor.Data.OHLC(e.Symbol_2, e.Interval, e.Chart_DateStart)
        If Chain1.IsDataReady AndAlso Chain2.IsDataReady Then
            ' Chain 0 receives the difference values and chain 1 the base values; l1 and l2 refer
            ' to them by that position.
            ret.Data.Add(New garleDor.Addin.TechnicalDataChain("Price Percentage Difference"))
            ret.Data.Add(New garleDor.Addin.TechnicalDataChain("Base Values"))
            Dim l1 As garleDor.Addin.TechnicalDataChain = ret.Data(0)
            Dim l2 As garleDor.Addin.TechnicalDataChain = ret.Data(1)
            Select Case e.Pin_From
                Case PairsAnalysisInput.EnumPinFrom.Relative_to_Open
                    ' Starts at index 1, so the first bar, which supplies the opening pin, gets no
                    ' output point.
                    For x As Integer = 1 To Chain1.Data.Count - 1
                        Dim vCurrent1 As garleDor.Data.HistoricalDataPoint = Chain1.Data(x)
                        Dim vCurrent2 As garleDor.Data.HistoricalDataPoint = Chain2.Data(x)
                        If vCurrent1 Is Nothing OrElse vCurrent2 Is Nothing Then Continue For
                        ' The pin is the Open of each chain's first bar and stays the same on
                        ' every iteration, so each result is the cumulative change since the chart
                        ' start.
                        Dim t1open As garleDor.Data.HistoricalDataPoint = Chain1.Data.ElementAtOrDefault(0)
                        Dim t2open As garleDor.Data.HistoricalDataPoint = Chain2.Data.ElementAtOrDefault(0)
                        If t1open Is Nothing OrElse t2open Is Nothing Then Continue For

                        Dim vOriginal As Decimal = vCurrent1.GetPricePointValue(e.Compare_Price)
                        AssetBase = vOriginal

                        PriceDifference = DataHelper.PercentageChangeSimple(t1open.Open, vOriginal)
                        Dim p2D As Decimal = DataHelper.PercentageChangeSimple(t2open.Open, vCurrent2.GetPricePointValue(e.Compare_Price))
                        ' For example, with asset 1 up 4 percent, asset 2 up 1 percent and
                        ' AssetBase at 50, Symbol_1_Data with Asset_1_Minus_Asset_2 gives 50 + (3
                        ' × 50) / 100 = 51.5, while Zero gives 3.
                        Select Case e.Offset_Type
                            Case PairsAnalysisInput.EnumOffsetType.Symbol_1_Data
                                Select Case e.Calculation_Method
                                    Case PairsAnalysisInput.EnumCalcMethod.Asset_1_Minus_Asset_2
                                        'percentage difference of asset 2 rebased on asset 1

                                        PriceDifference = AssetBase + (((PriceDifference - p2D) * AssetBase) / 100)
                                    Case PairsAnalysisInput.EnumCalcMethod.Asset_2_Minus_Asset_1
                                        PriceDifference = AssetBase + (((p2D - PriceDifference) * AssetBase) / 100)
                                End Select
                            Case PairsAnalysisInput.EnumOffsetType.Zero
                                Select Case e.Calculation_Method
                                    Case PairsAnalysisInput.EnumCalcMethod.Asset_1_Minus_Asset_2
                                        PriceDifference -= p2D
                                    Case PairsAnalysisInput.EnumCalcMethod.Asset_2_Minus_Asset_1
                                        PriceDifference = p2D - PriceDifference
                                End Select
                        End Select
                        ' Both series get exactly one item for each processed bar, dated by asset
                        ' 1's bar, so they stay aligned. Bars skipped by the Nothing checks add
                        ' nothing to either series.
                        l1.Data.Add(New garleDor.Addin.TechnicalOutputItem(PriceDifference, vCurrent1.Date))
                        l2.Data.Add(New garleDor.Addin.TechnicalOutputItem(AssetBase, vCurrent1.Date))

                    Next

                Case PairsAnalysisInput.EnumPinFrom.Relative_to_Previous_Candle
                    ' Starts at index 1 because each bar is compared with the bar before it.
                    For x As Integer = 1 To Chain1.Data.Count - 1
                        Dim vCurrent1 As garleDor.Data.HistoricalDataPoint = Chain1.Data(x)
                        Dim vCurrent2 As garleDor.Data.HistoricalDataPoint = Chain2.Data(x)
                        If vCurrent1 Is Nothing OrElse vCurrent2 Is Nothing Then Continue For
                        Dim vPrevious1 As garleDor.Data.HistoricalDataPoint = Chain1.Data(x - 1)
                        Dim vPrevious2 As garleDor.Data.HistoricalDataPoint = Chain2.Data(x - 1)
                        If vPrevious1 Is Nothing OrElse vPrevious2 Is Nothing Then Continue For
                        Dim vOriginal As Decimal = vCurrent1.GetPricePointValue(e.Compare_Price)
                        AssetBase = vOriginal
                        ' Each asset's change is measured from its own previous bar's compare
                        ' price, so the output shows bar-to-bar moves rather than a cumulative
                        ' one.
                        PriceDifference = DataHelper.PercentageChangeSimple(vPrevious1.GetPricePointValue(e.Compare_Price), vOriginal)
                        Dim p2D As Decimal = DataHelper.PercentageChangeSimple(vPrevious2.GetPricePointValue(e.Compare_Price), vCurrent2.GetPricePointValue(e.Compare_Price))
                        Select Case e.Offset_Type
                            Case PairsAnalysisInput.EnumOffsetType.Symbol_1_Data
                                Select Case e.Calculation_Method
                                    Case PairsAnalysisInput.EnumCalcMethod.Asset_1_Minus_Asset_2
                                        PriceDifference = AssetBase + (((PriceDifference - p2D) * AssetBase) / 100)
                                    Case PairsAnalysisInput.EnumCalcMethod.Asset_2_Minus_Asset_1
                                        PriceDifference = AssetBase + (((p2D - PriceDifference) * AssetBase) / 100)
                                End Select
                            Case PairsAnalysisInput.EnumOffsetType.Zero
                                Select Case e.Calculation_Method
                                    Case PairsAnalysisInput.EnumCalcMethod.Asset_1_Minus_Asset_2
                                        PriceDifference = PriceDifference - p2D
                                    Case PairsAnalysisInput.EnumCalcMethod.Asset_2_Minus_Asset_1
                                        PriceDifference = p2D - PriceDifference
                                End Select
                        End Select

                        l1.Data.Add(New garleDor.Addin.TechnicalOutputItem(PriceDifference, vCurrent1.Date))
                        l2.Data.Add(New garleDor.Addin.TechnicalOutputItem(AssetBase, vCurrent1.Date))

                    Next
            End Select
            ' The pens cross over: the difference line takes asset 2's pen and the base line takes
            ' asset 1's pen.
            l1.Pen = e.Period_Color_2
            l2.Pen = e.Period_Color_1

        Else
            ' Reached when either chain has not finished loading; the output then carries this
            ' error and no data chains.
            ret.Errors.Add("Data not ready!")
        End If
        Return ret
    End Function
End Class
