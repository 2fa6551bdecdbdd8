''' <summary>
''' An input that picks one of the extended moving averages, with the Kalman filter's settings that
''' DataHelper.GetMovingAverageLine reads when the Kalman filter is picked.
''' </summary>
Public Interface ISupportMovingAveragePlus
    Property Moving_Average_Type As DataHelper.MovingAverageListPlus
    Property Period As Integer
    Property PriceType As Data.HistoricalDataPoint.EnumPricePointType
    Property Price_Type As Data.HistoricalDataPointChain.EmumValueType
    Property Min_Gain_Variance As Decimal
    Property Min_Position_Variance As Decimal
    Property Min_Velocity_Variance As Decimal
    Property Use_Prediction As Boolean
End Interface
