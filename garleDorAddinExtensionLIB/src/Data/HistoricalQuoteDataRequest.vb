Namespace Data

    ''' <summary>A bar request that may reach back over several days (or trading days) before EndTime.</summary>
    <Serializable()> Public Class HistoricalQuoteDataRequest
        Inherits HistQuoteDataBaseRequest

        Public Enum EnumMultipleDays_DaysType
            Days
            Trading_Days
            Days_From_Today
        End Enum

        Public Property RequiresMultipleDays As Boolean
        Public Property MultipleDays_Days_Back As Integer
        Public Property MultipleDays_DaysType As EnumMultipleDays_DaysType
        Public Property Avoid_Weekends As Boolean = True
        ''' <summary>The kind of the requested symbol (stock, option ...).</summary>
        Public Property Type As Abstracts.Quote.EnumType
        ''' <summary>How many of the last bars the answer leaves out.</summary>
        Public Property Truncated_Intervals As Integer
        ''' <summary>The caller only reads the answer, so the pooled chain itself may be handed out.</summary>
        Public Property IsSafeRequest As Boolean

        Public Function RequiresTruncation() As Boolean
            Return Truncated_Intervals > 0
        End Function

    End Class

End Namespace
