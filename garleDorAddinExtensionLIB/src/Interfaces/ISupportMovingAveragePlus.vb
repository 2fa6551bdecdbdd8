Namespace Interfaces

    ''' <summary>
    ''' An input that picks one of the extended moving averages (with the Kalman filter's variances).
    ''' </summary>
    Public Interface ISupportMovingAveragePlus

        Property Period As Integer
        Property PriceType As Data.HistoricalDataPoint.EnumPricePointType
        Property Price_Type As Data.HistoricalDataPointChain.EmumValueType
        Property Min_Gain_Variance As Decimal
        Property Min_Position_Variance As Decimal
        Property Min_Velocity_Variance As Decimal
        Property Use_Prediction As Boolean
    End Interface

End Namespace
