''' <summary>
''' Settings for a Kalman filter line: price point, three minimum variances, and a prediction
''' toggle.
''' </summary>
Public Interface IKalmanFilterLineInput
    Property PriceType As Data.HistoricalDataPoint.EnumPricePointType
    Property Min_Position_Variance As Decimal
    Property Min_Velocity_Variance As Decimal
    Property Min_Gain_Variance As Decimal
    Property Use_Prediction As Boolean
End Interface
