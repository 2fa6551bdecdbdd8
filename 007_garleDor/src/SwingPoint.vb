''' <summary>
''' Pairs a historical data point with a swing classification of high, low or Na. It offers tests
''' for the type, the opposite classification, and the price extreme that matches the type: High for
''' a swing high and Low for a swing low.
''' </summary>
Public NotInheritable Class SwingPoint
    Public DataPoint As garleDor.Data.HistoricalDataPoint
    ''' <summary>
    ''' Defaults to Na until the constructor assigns a type.
    ''' </summary>
    Public SwingPointType As EnumSwingPointType = EnumSwingPointType.Na

#Region " Constructors "
    ''' <summary>
    ''' Stores both arguments as given; nothing checks the type against the point's prices.
    ''' </summary>
    Public Sub New(MiddlePoint As Data.HistoricalDataPoint, E As EnumSwingPointType)
        Me.DataPoint = MiddlePoint
        Me.SwingPointType = E
    End Sub
#End Region
#Region " Functions - Methods "
    Public Function IsHighPoint() As Boolean

        Return Me.SwingPointType = EnumSwingPointType.Swing_High_Point
    End Function

    Public Function IsLowPoint() As Boolean
        Return Me.SwingPointType = EnumSwingPointType.Swing_Low_Point
    End Function

    ''' <summary>
    ''' Swaps high and low, and maps Na and any other value to Na.
    ''' </summary>
    Public Function GetInvertedSwingPointType() As EnumSwingPointType
        Select Case SwingPointType
            Case EnumSwingPointType.Swing_High_Point
                Return EnumSwingPointType.Swing_Low_Point
            Case EnumSwingPointType.Swing_Low_Point
                Return EnumSwingPointType.Swing_High_Point
            Case Else
                Return EnumSwingPointType.Na
        End Select
    End Function
#End Region

#Region " Enums "
    Public Enum EnumSwingPointSearchFilter
        All
        High_Point
        Low_Point
    End Enum

    Public Enum EnumSwingPointSearchType
        Simple_3_Point_Pattern
        Complex_Patterns
    End Enum

    Public Enum EnumSwingPointType
        Na
        Swing_High_Point
        Swing_Low_Point
    End Enum

#End Region

    ''' <summary>
    ''' For Na, this returns Nothing, which for Decimal is 0. A zero result alone therefore does not
    ''' distinguish an Na point from a zero price.
    ''' </summary>
    Public ReadOnly Property ExtremePrice As Decimal
        Get
            Select Case SwingPointType
                Case EnumSwingPointType.Swing_High_Point
                    Return DataPoint.High
                Case EnumSwingPointType.Swing_Low_Point
                    Return DataPoint.Low
            End Select
            Return Nothing
        End Get
    End Property
End Class
