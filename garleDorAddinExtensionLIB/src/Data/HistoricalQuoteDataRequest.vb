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

    End Class

End Namespace
