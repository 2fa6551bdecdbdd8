Imports garleDor
Namespace Global.A
    ''' <summary>
    ''' Settings for an ATR based constraint: selection method, true range type, factor, bounds and
    ''' absolute size. The properties are plain storage with no checks, so Minimum above Maximum or
    ''' a negative factor is kept as given.
    ''' </summary>
    Friend Class ATRBasedConstraintSettings
        ''' <summary>
        ''' GetATR returns Absolute_Size outright for Absolute_Size or Use_Static_Value; any other
        ''' method averages true ranges.
        ''' </summary>
        Private _selectionMethod As garleDor.Enums.EnumATRBasedContraintSelection
        Public Property Selection_Method() As garleDor.Enums.EnumATRBasedContraintSelection
            Get
                Return _selectionMethod
            End Get
            Set(ByVal value As garleDor.Enums.EnumATRBasedContraintSelection)
                _selectionMethod = value
            End Set
        End Property

        ''' <summary>
        ''' Chooses how GetATRValues measures each candle's true range before the plain mean is
        ''' taken.
        ''' </summary>
        Private _atrType As garleDor.Data.HistoricalDataPoint.EnumTrueRangeType
        Public Property ATR_Type() As garleDor.Data.HistoricalDataPoint.EnumTrueRangeType
            Get
                Return _atrType
            End Get
            Set(ByVal value As garleDor.Data.HistoricalDataPoint.EnumTrueRangeType)
                _atrType = value
            End Set
        End Property

        ''' <summary>
        ''' Multiplies the mean true range: a mean of 0.8 and a factor of 1.5 give 1.2 before
        ''' bounding.
        ''' </summary>
        Private _averageTrueRangeFactor As Decimal
        Public Property Average_True_Range_Factor() As Decimal
            Get
                Return _averageTrueRangeFactor
            End Get
            Set(ByVal value As Decimal)
                _averageTrueRangeFactor = value
            End Set
        End Property

        ''' <summary>
        ''' Applied by Constrain with zero bounds ignored, so 0 means no floor; a Minimum of 1.5
        ''' lifts the 1.2 above to 1.5.
        ''' </summary>
        Private _minimum As Decimal
        Public Property Minimum() As Decimal
            Get
                Return _minimum
            End Get
            Set(ByVal value As Decimal)
                _minimum = value
            End Set
        End Property

        ''' <summary>
        ''' Same rule for the ceiling: 0 means none, while a Maximum of 1.0 cuts 1.2 to 1.0.
        ''' </summary>
        Private _maximum As Decimal
        Public Property Maximum() As Decimal
            Get
                Return _maximum
            End Get
            Set(ByVal value As Decimal)
                _maximum = value
            End Set
        End Property

        ''' <summary>
        ''' Used only when the selection method bypasses the average, and then Minimum and Maximum
        ''' are not applied.
        ''' </summary>
        Private _absoluteSize As Decimal
        Public Property Absolute_Size() As Decimal
            Get
                Return _absoluteSize
            End Get
            Set(ByVal value As Decimal)
                _absoluteSize = value
            End Set
        End Property

    End Class
End Namespace
