' Holds the settings for a trendline projection signal. These cover how the line is fitted (first
' and last candle, or linear regression) and how many candles it spans. They also set which price
' builds the line, which current price is compared with it, and the money-unit band above and
' below the projected value. The Candles setter enforces a floor of two, the fewest points a line
' can pass through.
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Data

Imports System.ComponentModel.DataAnnotations

<Serializable()> Public NotInheritable Class TrendLineProjectionInput : Inherits LocalSignalInputBase


    Public Enum EnumTrendLineProjectionMethod
        First_and_Last_Candle
        Linear_Regression
    End Enum

    Sub New()
        MyBase.New()

    End Sub

    <Display(Description:="Method used to determine how the trendline is calculated.")> Public Property Projection_Method As EnumTrendLineProjectionMethod = EnumTrendLineProjectionMethod.First_and_Last_Candle

    Private _Candles As Integer = 2
    <Display(Description:="Number of candles to use when determining the Trendline Projection. Minimum value is 2.")> Public Property Candles As Integer

        Get

            Return _Candles

        End Get

        Set(value As Integer)

            ' Values below 2 are raised to 2, so Candles is never smaller than 2.
            If value < 2 Then

                value = 2

            End If

            _Candles = value

        End Set

    End Property

    ''' <summary>
    ''' With the defaults, the band runs from 0.02 above to 0.02 below the projected value. The
    ''' lower limit is stored as a negative offset.
    ''' </summary>
    <Display(Description:="Maximum limit above projected trendline value. Measured in money units.")> Public Property Maximum_Tolerance As Decimal = 0.02D
    <Display(Description:="Maximum limit below projected trendline value. Measured in money units.")> Public Property Minimum_Tolerance As Decimal = -0.02D
    <Display(Description:="Specifies current price type to use when determining if it falls within trendline projection tolerance.")> Public Property Current_Price_Type As HistoricalDataPoint.EnumPricePointType = HistoricalDataPoint.EnumPricePointType.Open
    ''' <summary>
    ''' The Display Name gives this property the form label "Trendline Price Type" in place of its
    ''' property name.
    ''' </summary>
    <Display(Name:="Trendline Price Type", Description:="Specifies price type to use when determining trendline.")> Public Property Compare_Type As HistoricalDataPoint.EnumPricePointType = HistoricalDataPoint.EnumPricePointType.Open

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return (MyBase.Symbol & String.Format(" c({0}) t({1}) mx({2}) mx({3}) m({4})",
                                                  Candles,
                                                  Compare_Type.ToString(),
                                                  Maximum_Tolerance,
                                                  Minimum_Tolerance,
                                                  Projection_Method.ToString)).Trim
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean

        Return True

    End Function

End Class
