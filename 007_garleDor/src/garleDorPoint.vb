''' <summary>
''' Chart point holding X and Y coordinates, a date, and angle and length values, with helpers that
''' compare angle signs. Constructors taking a historical data point put the bar date's ticks in X
''' and a price in Y, the close unless a price point type is chosen. The two-Single constructor
''' instead derives Date from Y read as ticks, as the YToDate helpers do. Angle and Length are only
''' stored here and set by callers.
''' </summary>
Public NotInheritable Class garleDorPoint
    ''' <summary>
    ''' Date is derived from Y, not X. Example: Y = 0 gives Date.MinValue; a negative Y makes the
    ''' Date constructor throw. Y arrives as a Single, so large tick counts keep only about seven
    ''' significant digits.
    ''' </summary>
    Public Sub New(ByVal _x As Single, ByVal _y As Single)
        X = _x
        Y = _y
        [Date] = New Date(CLng(Y))
    End Sub

    Private yValue As Double
    Public Property Y() As Double
        Get
            Return yValue
        End Get
        Set(ByVal value As Double)
            yValue = value
        End Set
    End Property

    Private xValue As Double
    Public Property X() As Double
        Get
            Return xValue
        End Get
        Set(ByVal value As Double)
            xValue = value
        End Set
    End Property

    ''' <summary>
    ''' X in ticks keeps points in date order; Y is the price that GetPricePointValue selects for t.
    ''' </summary>
    Public Sub New(ByVal p As Data.HistoricalDataPoint, ByVal t As Data.HistoricalDataPoint.EnumPricePointType)
        X = p.Date.Ticks()
        Y = p.GetPricePointValue(t)
        [Date] = p.Date
    End Sub

    ''' <summary>
    ''' Same as the constructor above with the closing price as Y.
    ''' </summary>
    Public Sub New(ByVal p As Data.HistoricalDataPoint)
        X = p.Date.Ticks()
        Y = p.Close
        [Date] = p.Date
    End Sub

    ''' <summary>
    ''' Y is read as ticks; CLng rounds half to even, so Y = 10.5 gives 10 ticks, and values outside
    ''' the Date tick range throw.
    ''' </summary>
    Public Function YToDate() As Date
        Return New Date(CLng(Y))
    End Function

    Public Function YToDate(ByVal _y As Double) As Date
        Return New Date(CLng(_y))
    End Function

    ''' <summary>
    ''' Leaves every value at its default: zero coordinates, angle and length, and Date.MinValue.
    ''' </summary>
    Public Sub New()

    End Sub


    Private dateValue As Date
    Public Property [Date]() As Date
        Get
            Return dateValue
        End Get
        Set(ByVal value As Date)
            dateValue = value
        End Set
    End Property

    Private angleValue As Double
    Public Property Angle() As Double
        Get
            Return angleValue
        End Get
        Set(ByVal value As Double)
            angleValue = value
        End Set
    End Property

    Private lengthValue As Decimal
    Public Property Length() As Decimal
        Get
            Return lengthValue
        End Get
        Set(ByVal value As Decimal)
            lengthValue = value
        End Set
    End Property


    ''' <summary>
    ''' True when both angles share a sign or both are exactly zero. Example: 3 and 0.1 give True,
    ''' -1 and -5 give True, 0 and -2 give False.
    ''' </summary>
    Public Function IsSimilarAngle(ByVal i As garleDorPoint) As Boolean
        If ((Angle > 0 AndAlso i.Angle > 0) OrElse (Angle = 0 AndAlso i.Angle = 0)) OrElse (Angle < 0 AndAlso i.Angle < 0) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Zero counts as neither negative here nor positive in IsPositiveAngle.
    ''' </summary>
    Public Function IsNegativeAngle() As Boolean
        If Angle < 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function IsPositiveAngle() As Boolean
        If Angle > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
