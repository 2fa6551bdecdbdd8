Namespace Data

    ''' <summary>
    ''' The bars a request returned, in time order, with the request it answers, the value arrays
    ''' the indicators work on and the bar times the add-ins snap to.
    ''' </summary>
    <Serializable()> Public Class HistoricalDataPointChain
        Inherits HistQuoteDataBaseRequest

        Public Enum EmumValueType
            Close
            Open
            High
            Low
            Median
            Typical
            Typical_Weighted
            Closing_Price = Close
        End Enum

        Public Property Data As New List(Of HistoricalDataPoint)

        ''' <summary>Raised with the streaming quote after Append starts a new bar with it.</summary>
        <NonSerialized()> Public Event AfterQuoteAppended(q As Abstracts.Quote)
        ''' <summary>Raised with the streaming quote after Append moves the last bar with it.</summary>
        <NonSerialized()> Public Event AfterQuoteUpdated(q As Abstracts.Quote)
        ''' <summary>Raised after Update has merged new bars into these.</summary>
        <NonSerialized()> Public Event UpdateComplete()
        Public Property DataReturnedInvalid As Boolean

        Public Sub New()
        End Sub

        Public Sub New(Request As HistQuoteDataBaseRequest)
            CopyRequestFrom(Request)
        End Sub

        ''' <summary>Whether there are bars to work on.</summary>
        Public ReadOnly Property IsDataReady As Boolean
            Get
                Return Not DataReturnedInvalid AndAlso Data IsNot Nothing AndAlso Data.Count > 0
            End Get
        End Property

        Public ReadOnly Property OpenValues As Double()
            Get
                Return Data.Select(Function(d) d.Open).ToArray
            End Get
        End Property

        Public ReadOnly Property HighValues As Double()
            Get
                Return Data.Select(Function(d) d.High).ToArray
            End Get
        End Property

        Public ReadOnly Property LowValues As Double()
            Get
                Return Data.Select(Function(d) d.Low).ToArray
            End Get
        End Property

        Public ReadOnly Property CloseValues As Double()
            Get
                Return Data.Select(Function(d) d.Close).ToArray
            End Get
        End Property

        Public ReadOnly Property VolumeValues As Double()
            Get
                Return Data.Select(Function(d) CDbl(d.Volume)).ToArray
            End Get
        End Property

        ''' <summary>One value per bar: a price, the median (H+L)/2, the typical (H+L+C)/3 or the weighted typical (H+L+2C)/4.</summary>
        Public Function GetPriceValues(e As EmumValueType) As Double()
            Select Case e
                Case EmumValueType.Open : Return OpenValues
                Case EmumValueType.High : Return HighValues
                Case EmumValueType.Low : Return LowValues
                Case EmumValueType.Median : Return Data.Select(Function(d) (d.High + d.Low) / 2).ToArray
                Case EmumValueType.Typical : Return Data.Select(Function(d) (d.High + d.Low + d.Close) / 3).ToArray
                Case EmumValueType.Typical_Weighted : Return Data.Select(Function(d) (d.High + d.Low + 2 * d.Close) / 4).ToArray
                Case Else : Return CloseValues
            End Select
        End Function

        Public Sub Add(e As HistoricalDataPoint)
            Data.Add(e)
        End Sub

        Public Sub AddRange(e As IEnumerable(Of HistoricalDataPoint))
            Data.AddRange(e)
        End Sub

        Public Sub Clear()
            Data.Clear()
        End Sub

        ''' <summary>Adds the bars of e from the one that holds StartTime (a daily bar of StartTime's day, dated 00:00, too) up to EndTime.</summary>
        Public Sub AddRange(e As HistoricalDataPointChain, StartTime As DateTime, EndTime As DateTime)
            If e Is Nothing Then Return
            Data.AddRange(e.Data.Where(Function(d) d IsNot Nothing AndAlso d.Date >= PeriodStart(StartTime, e.Interval) AndAlso d.Date <= EndTime))
        End Sub

        ''' <summary>Saved with its bars, so a chart written to disk (DataApplication.SaveChartDatatoDisk) or copied (Copy) keeps them.</summary>
        Public Overrides Function Save() As XElement
            Dim x = MyBase.Save()
            x.Add(SaveItems("Data", Data))
            Return x
        End Function

        Public Overrides Sub Load(e As XElement)
            MyBase.Load(e)
            If e.Element("Data") IsNot Nothing Then Data = e.Element("Data").Elements.Select(Function(i) Loaded(New HistoricalDataPoint, i)).ToList
        End Sub

        ''' <summary>The bars of e replace these (the request stays).</summary>
        Public Sub LoadFrom(e As HistoricalDataPointChain)
            Data = If(e Is Nothing, New List(Of HistoricalDataPoint), New List(Of HistoricalDataPoint)(e.Data))
            DataReturnedInvalid = e IsNot Nothing AndAlso e.DataReturnedInvalid
        End Sub

        ''' <summary>Takes e's request (symbol, interval, times) and data route, not its bars.</summary>
        Public Sub CopyContext(e As HistoricalDataPointChain)
            CopyRequestFrom(e)
            DataSourceRoute = e.DataSourceRoute
        End Sub

        ''' <summary>
        ''' Merges the bars of e into these: a bar of the same time replaces the old one, newer
        ''' and missing bars are added, and the bars stay in time order.
        ''' </summary>
        Public Sub Update(e As HistoricalDataPointChain)
            If e Is Nothing OrElse e.Data Is Nothing Then Return
            SyncLock Data
                Dim byDate = Data.Where(Function(d) d IsNot Nothing).GroupBy(Function(d) d.Date).ToDictionary(Function(g) g.Key, Function(g) g.Last)
                For Each d In e.Data.Where(Function(x) x IsNot Nothing)
                    byDate(d.Date) = d
                Next
                Data = byDate.Values.OrderBy(Function(d) d.Date).ToList
            End SyncLock
            RaiseEvent UpdateComplete()
        End Sub

        ''' <summary>Whether a streaming quote can be added to these bars: a chain that appends quotes, of the quote's symbol, with bars and a price.</summary>
        Public Function CanAppend(q As Abstracts.Quote) As Boolean
            Return AppendsQuoteData AndAlso q IsNot Nothing AndAlso IsDataReady AndAlso IsIntradayRequest() AndAlso
                Abstracts.CommonShared.StringEquals(q.symbol, Quote.symbol) AndAlso q.GetPriceFromPriceType(PriceBasis) > 0
        End Function

        ''' <summary>
        ''' Adds a streaming quote (its price by PriceBasis, at its time) to the bar that holds its
        ''' time: the last bar's high, low and close move with it, or a new bar starts.
        ''' </summary>
        Public Sub Append(q As Abstracts.Quote)
            Dim p As Double = q.GetPriceFromPriceType(PriceBasis)
            Dim t = If(q.DateTime = Nothing, Now, q.DateTime)
            Dim start = PeriodStart(t, Interval)
            Dim updated, appended As Boolean
            SyncLock Data
                Dim last = Data.LastOrDefault
                If last IsNot Nothing AndAlso last.Date = start Then
                    last.High = Math.Max(last.High, p)
                    last.Low = Math.Min(last.Low, p)
                    last.Close = p
                    updated = True
                ElseIf last Is Nothing OrElse start > last.Date Then
                    Data.Add(New HistoricalDataPoint(start, p, p, p, p, 0))
                    appended = True
                End If
            End SyncLock
            If updated Then RaiseEvent AfterQuoteUpdated(q)
            If appended Then RaiseEvent AfterQuoteAppended(q)
        End Sub

        ''' <summary>Drops the last n bars.</summary>
        Public Sub Truncate(n As Integer)
            If n <= 0 Then Return
            Data.RemoveRange(Math.Max(0, Data.Count - n), Math.Min(n, Data.Count))
        End Sub

        ''' <summary>Drops the bars before d.</summary>
        Public Sub TruncateBefore(d As DateTime)
            Data.RemoveAll(Function(b) b Is Nothing OrElse b.Date < d)
        End Sub

        ''' <summary>Whether a bar is sound: prices above zero and the high not below the low, open or close.</summary>
        Private Shared Function IsValidBar(b As HistoricalDataPoint) As Boolean
            Return b IsNot Nothing AndAlso b.Low > 0 AndAlso b.High >= b.Low AndAlso b.High >= Math.Max(b.Open, b.Close) AndAlso b.Low <= Math.Min(b.Open, b.Close)
        End Function

        ''' <summary>Drops unsound bars and doubles of a time (the later one stays), and puts the bars in time order.</summary>
        Public Sub ApplyDataIntegrityCheck()
            SyncLock Data
                Data = Data.Where(AddressOf IsValidBar).GroupBy(Function(d) d.Date).Select(Function(g) g.Last).OrderBy(Function(d) d.Date).ToList
            End SyncLock
        End Sub

        ''' <summary>Bars that are all sound, in time order, without doubles.</summary>
        Public ReadOnly Property IsHealthy As Boolean
            Get
                If Not IsDataReady Then Return False
                For i = 0 To Data.Count - 1
                    If Not IsValidBar(Data(i)) Then Return False
                    If i > 0 AndAlso Data(i).Date <= Data(i - 1).Date Then Return False
                Next
                Return True
            End Get
        End Property

        ''' <summary>Whether the bars start with the session (an intraday chart of a day the symbol didn't trade from the open is not full).</summary>
        Public ReadOnly Property IsFullTradingDay As Boolean
            Get
                If Not IsDataReady Then Return False
                If Not IsIntradayRequest() Then Return True
                Dim first = Data.First.Date
                Return first < Abstracts.MarketMath.IntraDayStartTime(first).AddTicks(IntervalToTicks(Interval))
            End Get
        End Property

        Public Function GetSystemStateReportItem() As Abstracts.SystemStateReportItem
            Dim r As New Abstracts.SystemStateReportItem(If(ID, Symbol), Data.Count & " bars")
            r.Add(New Abstracts.SystemStateReportItem("Healthy", IsHealthy))
            If IsDataReady Then r.Add(New Abstracts.SystemStateReportItem("Last bar", Data.Last.Date))
            Return r
        End Function

        Public Function IndexOf(e As HistoricalDataPoint) As Integer
            Return Data.IndexOf(e)
        End Function

        ''' <summary>The length of one bar of the interval, in ticks.</summary>
        Public Shared Function IntervalToTicks(e As EnumBarInterval) As Long
            If e > SecondsBase Then Return TimeSpan.FromSeconds(e - SecondsBase).Ticks
            Return TimeSpan.FromMinutes(e).Ticks
        End Function

        ''' <summary>The time n bars of the interval take.</summary>
        Public Shared Function ConvertCandleToTime(n As Integer, e As EnumBarInterval) As TimeSpan
            Return TimeSpan.FromTicks(n * IntervalToTicks(e))
        End Function

        Public Shared Function IntervalToTimeSpan(e As EnumBarInterval) As TimeSpan
            Return TimeSpan.FromTicks(IntervalToTicks(e))
        End Function

        Public Shared Function IntervalToMinutes(e As EnumBarInterval) As Double
            Return IntervalToTimeSpan(e).TotalMinutes
        End Function

        ''' <summary>
        ''' The start time of the bar that holds d: the latest bar that starts at or before d, or,
        ''' without one, d rounded down to the interval.
        ''' </summary>
        Public Function GetSnapPoint(d As DateTime) As DateTime
            Dim bar = Data.Where(Function(p) p IsNot Nothing AndAlso p.Date <= d).OrderBy(Function(p) p.Date).LastOrDefault
            If bar IsNot Nothing Then Return bar.Date
            If Not IsIntradayRequest() Then Return d.Date
            Dim t = IntervalToTicks(Interval)
            Return d.Date.AddTicks((d.TimeOfDay.Ticks \ t) * t)
        End Function

        ''' <summary>
        ''' The bars combined into bars of a longer interval (e.g. 1-minute bars into 5-minute bars):
        ''' each group of bars that fall in the same period becomes one bar (first open, highest
        ''' high, lowest low, last close, total volume) dated at the period's start.
        ''' </summary>
        Public Function ConvertTo(e As EnumBarInterval) As HistoricalDataPointChain
            Dim r As New HistoricalDataPointChain(Me)
            r.Interval = e
            r.ID = Nothing
            For Each g In Data.Where(Function(d) d IsNot Nothing).OrderBy(Function(d) d.Date).GroupBy(Function(d) PeriodStart(d.Date, e))
                r.Data.Add(New HistoricalDataPoint(g.Key, g.First.Open, g.Max(Function(d) d.High), g.Min(Function(d) d.Low), g.Last.Close, g.Sum(Function(d) d.Volume)))
            Next
            Return r
        End Function

        Private Shared Function PeriodStart(d As DateTime, e As EnumBarInterval) As DateTime
            Select Case e
                Case EnumBarInterval.Yearly_364 : Return New DateTime(d.Year, 1, 1)
                Case EnumBarInterval.Monthly_30 : Return New DateTime(d.Year, d.Month, 1)
                Case EnumBarInterval.Weekly_7 : Return d.Date.AddDays(-((7 + CInt(d.DayOfWeek) - CInt(DayOfWeek.Monday)) Mod 7))
                Case EnumBarInterval.Daily_1 : Return d.Date
            End Select
            Dim t = IntervalToTicks(e)
            Return d.Date.AddTicks((d.TimeOfDay.Ticks \ t) * t)
        End Function

        ''' <summary>All bars as one: first open, highest high, lowest low, last close, total volume.</summary>
        Public Function CompressToSingleDataPoint() As HistoricalDataPoint
            If Not IsDataReady Then Return New HistoricalDataPoint
            Return New HistoricalDataPoint(Data.First.Date, Data.First.Open, Data.Max(Function(d) d.High), Data.Min(Function(d) d.Low), Data.Last.Close, Data.Sum(Function(d) d.Volume))
        End Function

    End Class

End Namespace
