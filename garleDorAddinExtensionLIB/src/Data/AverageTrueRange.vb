Namespace Data

    ''' <summary>
    ''' The average true range of the bars of some trading days: each bar's true range against the
    ''' bar before it on the same day (the first bar of a day against nothing), averaged.
    ''' </summary>
    <Serializable()> Public Class AverageTrueRange
        Inherits Abstracts.BaseAbstract

        Public Property Interval As HistQuoteDataBaseRequest.EnumBarInterval
        Public Property True_Range_Type As HistoricalDataPoint.EnumTrueRangeType
        Public Property Value As Double
        Public Property Bars As Integer

        Public Sub New()
        End Sub

        Public Sub New(Days As IEnumerable(Of HistoricalDataPointChain), True_Range_Type As HistoricalDataPoint.EnumTrueRangeType, Interval As HistQuoteDataBaseRequest.EnumBarInterval)
            Me.Interval = Interval
            Me.True_Range_Type = True_Range_Type
            Dim ranges As New List(Of Double)
            For Each d In Days
                Dim previous As HistoricalDataPoint = Nothing
                For Each b In d.Data.Where(Function(x) x IsNot Nothing)
                    ranges.Add(b.GetTrueRange(previous, True_Range_Type))
                    previous = b
                Next
            Next
            Bars = ranges.Count
            If Bars = 0 Then
                Errors.Add("No bars to measure.")
            Else
                Value = ranges.Average
            End If
        End Sub

        ''' <summary>The average true range of consecutive bars (the first against nothing); 0 without bars.</summary>
        Public Shared Function GetATRTrueRange(Bars As IEnumerable(Of HistoricalDataPoint), True_Range_Type As HistoricalDataPoint.EnumTrueRangeType) As Double
            Dim ranges As New List(Of Double)
            Dim previous As HistoricalDataPoint = Nothing
            For Each b In Bars.Where(Function(x) x IsNot Nothing)
                ranges.Add(b.GetTrueRange(previous, True_Range_Type))
                previous = b
            Next
            Return If(ranges.Count = 0, 0, ranges.Average)
        End Function

    End Class

End Namespace
