Namespace Data

    ''' <summary>Asks for the average true range of a symbol's bars over its last full trading days.</summary>
    <Serializable()> Public Class AverageTrueRangeRequest
        Inherits Abstracts.BaseAbstract

        Public Property Symbol As String
        Public Property Interval As HistQuoteDataBaseRequest.EnumBarInterval = HistQuoteDataBaseRequest.EnumBarInterval.MiniTick_5
        Public Property PreviousDays As Integer = 1
        Public Property True_Range_Type As HistoricalDataPoint.EnumTrueRangeType

    End Class

End Namespace
