' Builds one trailing-stop line for a chart overlay. garleDorADTrailingStopIndicatorInput holds
' the settings. GetData passes them, with the add-in's Now, to GetDataShared. That method loads
' the bars for the input and a second chain for the date MarketMath.GetPreviousTradingDay returns.
' It takes a true-range value from that second chain, scales it by Average_True_Range_Factor, then
' walks the current bars once, carrying the stop price from bar to bar. Both chains must be ready,
' and each bar yields one output item.
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Data
Imports garleDor.Extensions
Imports garleDor.Attributes
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' Typical trailing stop used to limit risk by moving stop prices higher and before entry, exits or lower and before stop-entry,
''' entry buys or higher and before stop-exit, short sells.
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class garleDorADTrailingStopIndicatorInput
    Inherits garleDor.GenericTechincalInput

    ''' <summary>
    ''' Defaults give a bullish, ratcheting stop at 1.25 times the true range, drawn with the pen
    ''' GetPen builds from Firebrick and 2; GetDataShared reads Targeting,
    ''' Average_True_Range_Factor, ATR_Type and Period_Color.
    ''' </summary>
    Public Sub New()
        Targeting = EnumTargeting.Upward_Bullish
        Behavior = EnumTrailingBehavior.Ratchet
        Average_True_Range_Factor = 1.25D
        ATR_Type = HistoricalDataPoint.EnumTrueRangeType.CW1
        Price_Type = HistoricalDataPoint.EnumPricePointType.Low
        Period_Color = GetPen(System.Windows.Media.Colors.Firebrick, 2)
    End Sub

    Public Enum EnumTargeting As Integer
        Upward_Bullish
        Downward_Bearish
    End Enum

    ''' <summary>
    ''' Sets the side of the first stop, below the first open for Upward_Bullish and above it for
    ''' Downward_Bearish, and which bars may move the stop afterwards.
    ''' </summary>
    Private _Targeting As EnumTargeting
    <Display(Description:="Specifies the type of trend to trail.")>
    Public Property Targeting() As EnumTargeting
        Get
            Return _Targeting
        End Get
        Set(ByVal value As EnumTargeting)
            _Targeting = value
        End Set
    End Property

    Public Enum EnumTrailingBehavior As Integer
        Ratchet
        No_Ratchet
    End Enum

    Private _Behavior As EnumTrailingBehavior
    <Display(Description:="Specifies the type of behavior of the trailing stop price. Ratcheting locks price when unfavorable prices movements and allow movement in favorable conditions.")>
    Friend Property Behavior() As EnumTrailingBehavior
        Get
            Return _Behavior
        End Get
        Set(ByVal value As EnumTrailingBehavior)
            _Behavior = value
        End Set
    End Property

    ''' <summary>
    ''' Multiplies the true-range value from the previous-day chain; the product is the single
    ''' distance TR used for every bar, e.g. a range of 1.6 times 1.25 gives 2.
    ''' </summary>
    Private _Average_True_Range_Factor As Decimal
    <Display(Description:="Amount to adjust the TR value by.")>
    Public Property Average_True_Range_Factor() As Decimal
        Get
            Return _Average_True_Range_Factor
        End Get
        Set(ByVal value As Decimal)
            _Average_True_Range_Factor = value
        End Set
    End Property

    Private _ATR_Type As HistoricalDataPoint.EnumTrueRangeType
    <Display(Description:="CH = Current High , PL = Previous Low , CL = Current Low , PC = Previous Close")>
    Friend Property ATR_Type() As HistoricalDataPoint.EnumTrueRangeType
        Get
            Return _ATR_Type
        End Get
        Set(ByVal value As HistoricalDataPoint.EnumTrueRangeType)
            _ATR_Type = value
        End Set
    End Property


    <HidesAtChartConfiguration, HideFormMember()>
    Public Overrides Property Offset As Decimal

    <HidesAtChartConfiguration, HideFormMember()>
    Public Overrides Property Period As Integer

    Friend Property Price_Type As HistoricalDataPoint.EnumPricePointType

    ''' <summary>
    ''' Joins Symbol with the factor and the targeting name with underscores turned to spaces, e.g.
    ''' symbol ABC, factor 1.25 and Upward_Bullish give "ABC f(1.25) t(Upward Bullish)"; Trim
    ''' removes spaces at either end.
    ''' </summary>
    Public Overrides ReadOnly Property SubTitle As String
        Get
            Dim s As String
            s = (Me.Symbol & String.Format(" f({0}) t({1})", Average_True_Range_Factor, Targeting.ToString.Replace("_", " "))).Trim
            Return s
        End Get
    End Property

End Class

Public NotInheritable Class garleDorADTrailingStopIndicator
    Inherits garleDor.Addin.TechnicalBase

    Private _AddinInfo As garleDor.Addin.AddinClassInfo

    ''' <summary>
    ''' Builds the add-in description on first read and returns the same cached instance on every
    ''' later read.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo() As garleDor.Addin.AddinClassInfo
        Get
            If _AddinInfo Is Nothing Then
                _AddinInfo = New garleDor.Addin.AddinClassInfo

                With _AddinInfo
                    .Title = "[i] garleDor Advanced Trailing Stop"
                    .Description = "Trailing Stop based on ATR and other dynamic factors."
                    .UniqueGUID = "6B0E89E1-72F9-42DD-B48E-83A00F883D9C"
                    .Tag = ""
                    .UpdateURLFolder = "http://updates.example/Install/AppFiles/"
                    .ChartType = garleDor.Addin.AddinClassInfo.EnumChartType.Overlay
                    .AddinType = garleDor.Addin.AddinClassInfo.EnumAddinType.Signal

                    .Released = New DateTime(2013, 11, 7)
                    .Version = "1.0"
                End With
            End If
            Return _AddinInfo
        End Get
    End Property

    Public Function GetData(e As garleDorADTrailingStopIndicatorInput) As garleDor.Addin.TechnicalOutput
        Return GetDataShared(e, Me.Now)
    End Function

    Friend Shared Function GetDataShared(e As garleDorADTrailingStopIndicatorInput, D As Date) As Addin.TechnicalOutput
        Dim h As HistoricalDataPointChain = e.garleDor.Data.OHLC(e)
        Dim hp As HistoricalDataPointChain = e.garleDor.Data.OHLC(e.Symbol, e.Interval, MarketMath.GetPreviousTradingDay(D, True))
        Dim Result As New Addin.TechnicalOutput
        ' Both the plotted bars and the previous-day bars must be ready; otherwise the result
        ' carries only the error.
        If h.IsDataReady AndAlso hp.IsDataReady Then
            ' With one bar or none, the result comes back with no series and no error.
            If h.Data.Count > 1 Then
                Dim point As Data.HistoricalDataPoint
                Dim STPs As New Addin.TechnicalDataChain("garleDor Trailing Stop")

                ' TR is computed once and stays fixed for the whole run; it comes from the
                ' previous-day chain, not from the bars being plotted.
                Dim TR As Decimal =
                                AverageTrueRange.GetATRTrueRange(hp.Data, e.ATR_Type) * e.Average_True_Range_Factor
                Dim epp As Integer = h.Data.Count - 1

                point = h.Data(0)
                ' Seed value is the first open shifted by GetTargetValue, e.g. open 100 and TR 2
                ' give 98 for Upward_Bullish and 102 for Downward_Bearish.
                Dim Stp As Decimal = CDec(point.Open + GetTargetValue(TR, e.Targeting))
                STPs.Data.Add(New Addin.TechnicalOutputItem(Stp, point.Date))
                ' Each later bar emits exactly one item; bars that do not match the Targeting side
                ' leave Stp unchanged but still emit it.
                For lm As Integer = 1 To epp
                    Dim PD As Data.HistoricalDataPoint = h.Data(lm - 1)
                    point = h.Data(lm)
                    Select Case e.Targeting
                        Case garleDorADTrailingStopIndicatorInput.EnumTargeting.Upward_Bullish
                            ' A close above the stop lifts it to close minus TR only when the gap
                            ' exceeds TR, so a favourable close never lowers it; a close at or
                            ' below the stop drops it by the bar's body. Example with TR 2 and Stp
                            ' 98: close 103 gives 101, a next close of 102 keeps 101, and a bar
                            ' opening 99 and closing 100.5 gives 99.5.
                            If point.IsBullish Then
                                If point.Close > Stp Then
                                    Stp = If(Math.Abs(point.Close - Stp) > TR,
                                        point.Close - TR,
                                        Stp)
                                Else
                                    Stp -= Math.Abs(point.Open - point.Close)
                                End If
                            End If
                        Case garleDorADTrailingStopIndicatorInput.EnumTargeting.Downward_Bearish
                            ' Mirror of the bullish case: only bearish bars count, a close more
                            ' than TR below the stop pulls it down to close plus TR, and a close
                            ' at or above it raises the stop by the bar's body.
                            If point.IsBearish Then
                                If point.Close < Stp Then
                                    Stp = If(Math.Abs(point.Close - Stp) > TR,
                                        point.Close + TR,
                                        Stp)
                                Else
                                    Stp += Math.Abs(point.Open - point.Close)
                                End If
                            End If
                    End Select
                    STPs.Data.Add(New Addin.TechnicalOutputItem(Stp, point.Date))
                Next

                STPs.Pen = e.Period_Color
                Result.Data.Add(STPs)
            End If

        Else
            Result.Errors.Add("Data not ready!")
        End If
        h = Nothing
        hp = Nothing

        Return Result
    End Function

    ''' <summary>
    ''' Returns the signed offset for the first stop, +A for Downward_Bearish and -A for every other
    ''' value. The Decimal becomes a Double here, and the caller converts the sum back with CDec.
    ''' </summary>
    Private Shared Function GetTargetValue(ByVal A As Decimal, B As garleDorADTrailingStopIndicatorInput.EnumTargeting) As Double
        Select Case B
            Case garleDorADTrailingStopIndicatorInput.EnumTargeting.Downward_Bearish
                Return CDbl(A)
            Case Else
                Return CDbl(A * -1)
        End Select
    End Function
End Class
