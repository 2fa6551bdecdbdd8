' Produces a bullish, bearish or neutral signal for each candle by comparing it with the earlier
' candles in its look-back window. TrendSpiderInput holds the version, thresholds, window size and
' compare price. TrendSpider.GetData loads the OHLC chain, builds a window for each point after
' the first through DataHelper.GetSelectionData, and passes it to GetSpiderResults, which counts
' the earlier candles that lie below or above the window's last candle. Version_1 compares one
' chosen price point, while Version_2 counts a candle only when IsFullSpider finds more than half
' of the nine High/Low/Close pairings on one side. The collected items then go to Process.
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Data
Imports garleDor.Attributes
Imports garleDor.Interfaces
Imports garleDor.Rules
Imports garleDor.Serialization
Imports System.ComponentModel.DataAnnotations

#Region " Input "
<Serializable()>
Public NotInheritable Class TrendSpiderInput
    Inherits LocalSignalInputBase
    Implements IGenerateDataFormDisplayRules
    Implements IHistoricalDataWindowSelectionWithAllRequiredOption
    Public Enum EnumVersion
        Version_1
        Version_2
    End Enum

    <FormDisplayTrigger>
    Public Property Version As EnumVersion

    ''' <summary>
    ''' Read as a fraction: the ratio it is compared with is always below 1, so a value of 1 or more
    ''' never triggers.
    ''' </summary>
    <Display(Description:="Percentage of look back candles required to be considered a bullish trend.")>
    Public Property Bullish_Threshold As Decimal = 0.7D

    <Display(Description:="Percentage of look back candles required to be considered a bearish trend.")>
    Public Property Bearish_Threshold As Decimal = 0.7D

    Private _Candles As Integer = 10

    <Display(Name:="Selection Window", Description:="Number of candles to use when determining the trend. Minimum value is 2.")>
    Public Property Selection_Window_Size As Integer Implements IHistoricalDataWindowSelection.Selection_Window_Size
        Get
            Return _Candles
        End Get
        Set(ByVal value As Integer)
            ' Values below 2 are raised to 2, so the window holds the candle being judged plus at
            ' least one earlier candle to compare against.
            If value < 2 Then value = 2
            _Candles = value
        End Set
    End Property

    Public Property Selection_Shift As Integer Implements IHistoricalDataWindowSelection.Selection_Shift

    Public Property Selection_Window_All_Candles_Required As Boolean Implements IHistoricalDataWindowSelectionWithAllRequiredOption.Selection_Window_All_Candles_Required

    <Display(Description:="Specifies the price points used to calculate the trend.")>
    Public Property Compare_Type As HistoricalDataPoint.EnumPricePointType = HistoricalDataPoint.EnumPricePointType.Close

    Public Overrides ReadOnly Property SubTitle() As String
        Get
            ' With a window of 10 and both thresholds at 0.7, the text after the symbol reads
            ' c(10) b(0.7) r(0.7).
            Return String.Format("{0} c({1}) b({2}) r({3})", Symbol, Selection_Window_Size, Bullish_Threshold, Bearish_Threshold).Trim()
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    Public Overrides Function IsValid() As Boolean
        Errors.Clear()
        TechnicalInputBase.AddMustBeGreaterThan(Errors, "Candles", Selection_Window_Size, 0)
        Return Not Errors.HasErrors
    End Function

    Public Function GetDataFormDisplayRules(ByVal PropertyName As String) As DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim rules As DataFormDisplayRule = New DataFormDisplayRule
        Select Case PropertyName
            Case NameOf(Version)
                ' Compare_Type is read only by Version_1, so its field is toggled by whether that
                ' version is chosen.
                rules.AddToogleType(NameOf(Compare_Type), Version = EnumVersion.Version_1)
        End Select
        Return rules
    End Function

End Class
#End Region

<Serializable()>
Public NotInheritable Class TrendSpider
    Inherits LocalSignalBase

    Public ReadOnly Overrides Property AddinInfo() As AddinClassInfo
        Get
            Dim rv As AddinClassInfo = New AddinClassInfo() With
            {.Title = "[i] Trend Spider",
            .Description = "Uses multiple points of reference from the current candle creating a spider-like comparison of prices to detect trend."}
            rv.UniqueGUID = "92D021C0-E837-48D9-9D83-7870D4648D0E"
            rv.AddinType = AddinClassInfo.EnumAddinType.Indicator
            rv.Released = New Date(2013, 1, 8)
            rv.Updated = New Date(2018, 08, 17)
            rv.Version = "2.0.0.0"
            rv.QuickInfoURL = "http://www.vendor.example/DataWarehouse/Help/Manual/05_Working_With_Product/_Strategies/Strategy_Reference/Signals/20_Trend_Spider.htm"
            Return rv
        End Get
    End Property

    Public Function GetData(ByVal e As TrendSpiderInput) As SignalOutput
        Dim rv As SignalOutput = New SignalOutput
        ' An invalid input returns its errors; if validation failed without recording any, a
        ' generic message is added so the caller still sees an error.
        If e.IsValid = False Then
            rv.Errors.Clear()
            rv.Errors.Add(e.Errors)
            If rv.Errors.HasErrors = False Then rv.Errors.Add("Check input")
            Return rv
        End If
        Dim chainData As HistoricalDataPointChain = e.garleDor.Data.OHLC(e)
        Dim IDR As Integer = chainData.Data.Count
        If IDR > 1 Then
            ' Starts at 1, so the first point of the chain never gets a signal; each window is
            ' built for position ID and judged against the point at that position.
            For ID As Integer = 1 To IDR - 1
                rv.Data.AddRange(GetSpiderResults(DataHelper.GetSelectionData(e, chainData, ID), chainData.Data.ElementAtOrDefault(ID), e))
            Next
            Process(rv, e)
        Else
            rv.Errors.Add("Data not ready!")
        End If
        chainData = Nothing
        Return rv
    End Function

    Public Shared Function GetSpiderResults(ByVal l As List(Of HistoricalDataPoint), CurrentPoint As HistoricalDataPoint, e As TrendSpiderInput) As List(Of SignalOutputItem)
        Dim rv As List(Of SignalOutputItem)
        Dim rv1 As New List(Of SignalOutputItem)
        Dim IDR As Integer
        ' Windows with fewer than 2 candles give one neutral item, since there is nothing before
        ' the last candle to compare with.
        If l Is Nothing OrElse l.Count < 2 Then
            rv1.Add(New SignalOutputItem(CurrentPoint, SignalOutputItem.EnumSignalType.Neutral))
            rv = rv1
        Else
            IDR = l.Count
            Dim lastCandle As HistoricalDataPoint = l.Last

            Dim bullishCount As Integer, bearishCount As Integer

            Select Case e.Version
                Case TrendSpiderInput.EnumVersion.Version_1
                    Dim ct = e.Compare_Type
                    Dim Last = lastCandle.GetPricePointValue(ct)
                    ' Only the candles before the last are counted, and strict comparisons mean a
                    ' price equal to the last one counts for neither side.
                    bullishCount = (From p As HistoricalDataPoint In l.Take(IDR - 1) Where p.GetPricePointValue(ct) < Last).Count()
                    bearishCount = (From p As HistoricalDataPoint In l.Take(IDR - 1) Where p.GetPricePointValue(ct) > Last).Count()
                Case TrendSpiderInput.EnumVersion.Version_2
                    bullishCount = (From p As HistoricalDataPoint In l.Take(IDR - 1) Where IsFullSpider(p, lastCandle, DataHelper.BullBearBehavior2Options.Bullish, 0.5D)).Count()
                    bearishCount = (From p As HistoricalDataPoint In l.Take(IDR - 1) Where IsFullSpider(p, lastCandle, DataHelper.BullBearBehavior2Options.Bearish, 0.5D)).Count()
            End Select

            ' The divisor is the whole window, last candle included, so with 10 candles at most 9
            ' can count: 7 lower gives 7/10 = 0.7, which meets a 0.7 threshold, while 6 gives 0.6
            ' and does not. If both thresholds are met, two items are added for the same point.
            If bullishCount / IDR >= e.Bullish_Threshold Then rv1.Add(New SignalOutputItem(CurrentPoint, SignalOutputItem.EnumSignalType.Bullish))
            If bearishCount / IDR >= e.Bearish_Threshold Then rv1.Add(New SignalOutputItem(CurrentPoint, SignalOutputItem.EnumSignalType.Bearish))
            If rv1.Any = False Then rv1.Add(New SignalOutputItem(CurrentPoint, SignalOutputItem.EnumSignalType.Neutral))
            rv = rv1
        End If
        Return rv
    End Function

    Public Shared Function IsFullSpider(ByVal PreviousPoint As HistoricalDataPoint, CurrentPoint As HistoricalDataPoint, ByVal p As DataHelper.BullBearBehavior2Options, Optional Threshold As Decimal = 0.5D) As Boolean
        Dim rv As Boolean, rv1 As List(Of Boolean), rv2 As List(Of HistoricalDataPoint.EnumPricePointType)
        Select Case p
            Case DataHelper.BullBearBehavior2Options.Bullish
                ' A full gap up, with the current low at or above the previous high, counts at
                ' once; otherwise each of the previous candle's High, Low and Close is compared
                ' with each of the current candle's, nine checks in all.
                If CurrentPoint.Low >= PreviousPoint.High Then
                    rv = True
                Else
                    rv2 = GetPricePointTypes
                    rv1 = New List(Of Boolean)
                    For Each pricePointType1 In rv2
                        For Each pricePointType2 In rv2
                            rv1.Add(PreviousPoint.GetPricePointValue(pricePointType1) < CurrentPoint.GetPricePointValue(pricePointType2))
                        Next
                    Next
                End If
            Case DataHelper.BullBearBehavior2Options.Bearish
                If CurrentPoint.High <= PreviousPoint.Low Then
                    rv = True
                Else
                    rv2 = GetPricePointTypes()
                    rv1 = New List(Of Boolean)
                    For Each pricePointType1 In rv2
                        For Each pricePointType2 In rv2
                            rv1.Add(PreviousPoint.GetPricePointValue(pricePointType1) > CurrentPoint.GetPricePointValue(pricePointType2))
                        Next
                    Next
                End If
        End Select
        ' OrElse stops before the list is read when the gap case set rv, since rv1 is never filled
        ' then. The ratio uses floating division and must strictly exceed Threshold: 5 of 9 true
        ' gives about 0.56 and passes at 0.5, while 4 of 9 gives about 0.44 and fails.
        Return rv OrElse (rv1.Where(Function(l) l).Count / rv1.Count) > Threshold
    End Function
    ''' <summary>
    ''' Its three entries set the nine pairings that IsFullSpider checks.
    ''' </summary>
    Private Shared Function GetPricePointTypes() As List(Of HistoricalDataPoint.EnumPricePointType)
        Return New List(Of HistoricalDataPoint.EnumPricePointType)({HistoricalDataPoint.EnumPricePointType.High, HistoricalDataPoint.EnumPricePointType.Low, HistoricalDataPoint.EnumPricePointType.Close})
    End Function
End Class
