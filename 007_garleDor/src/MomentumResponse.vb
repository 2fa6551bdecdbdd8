''' <summary>
''' Holds a bullish and a bearish score that callers accumulate; every mutating method changes this
''' instance in place and returns it, so calls can be chained.
''' </summary>
<Serializable>
Public NotInheritable Class MomentumResponse
    Public Bullishness As Decimal
    Public Bearishness As Decimal

    Public Sub New()
    End Sub

    ''' <summary>
    ''' One side is set to 1 and the other left at zero.
    ''' </summary>
    Public Sub New(isBullish As Boolean)
        If isBullish Then
            Bullishness = 1
        Else
            Bearishness = 1
        End If
    End Sub

    Public Sub New(Bullishness As Decimal, Bearishness As Decimal)
        Me.Bullishness = Bullishness
        Me.Bearishness = Bearishness
    End Sub

    Friend Function ApplyWeighting(v As Decimal) As MomentumResponse
        Bullishness *= v
        Bearishness *= v
        Return Me
    End Function

    ''' <summary>
    ''' A positive v becomes bullishness; zero or a negative v is stored as is in bearishness, so
    ''' FromValue(-2.5) gives (0, -2.5).
    ''' </summary>
    Friend Shared Function FromValue(v As Double) As MomentumResponse
        If v > 0 Then
            Return New MomentumResponse(v, 0)
        Else
            Return New MomentumResponse(0, v)
        End If
    End Function

    Friend Function Add(e As MomentumResponse) As MomentumResponse
        Bullishness += e.Bullishness
        Bearishness += e.Bearishness
        Return Me
    End Function

    Friend Function Subtract(e As MomentumResponse) As MomentumResponse
        Bullishness -= e.Bullishness
        Bearishness -= e.Bearishness
        Return Me
    End Function

    ''' <summary>
    ''' Same sign split as FromValue, but added onto the existing scores.
    ''' </summary>
    Friend Function AddMomentum(v As Decimal) As MomentumResponse
        If v > 0 Then
            Bullishness += v
        Else
            Bearishness += v
        End If
        Return Me
    End Function
End Class
