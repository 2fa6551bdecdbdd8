' Provides the input settings and the loader for the morning star candlestick pattern. The input
' adds a non-negative Offset and a Penetration factor that defaults to 0.5. The loader fetches
' OHLC bars for the input and runs the pattern either through GetPatterns or through
' GetIndicatorData, on arrays it fills itself. It returns a CandleStickPatternOutput whose Errors
' list explains any failure.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Addin
Imports garleDor.Data
Imports TicTacTec.TA.Library
<Serializable()>
Public NotInheritable Class GenericIndicatorInputCdlMorningStar
    Inherits LocalGenericPatternInput

    Sub New()
        Penetration = 0.5
    End Sub

    Private _Offset As Integer
    <Display(Description:="Specifies starting position of historical candle search for pattern. Zero denotes current candle.")>
    Public Property Offset As Integer
        Get
            Return _Offset
        End Get
        Set(value As Integer)
            ' Negative values are clamped, so setting -3 stores 0.
            If value < 0 Then value = 0

            _Offset = value
        End Set
    End Property

    Public Property Penetration As Double
End Class

<Serializable()>
Public NotInheritable Class GenericIndicatorLoaderCdlMorningStar
    Inherits GenericPatternLoader

    Sub New()
        Me.AddinBaseName = "CdlMorningStar"
    End Sub

    ''' <summary>
    ''' e must be a GenericIndicatorInputCdlMorningStar at runtime, because CType throws
    ''' InvalidCastException for other types. Penetration sits between the close values and the
    ''' output fields.
    ''' </summary>
    Friend Overrides Function GetParameterArray(e As GenericPatternInput) As Object
        Return {e.In_StartIndex,
           e.In_EndIndex,
           e.In_OpenValues,
           e.In_HighValues,
           e.In_LowValues,
           e.In_CloseValues,
           CType(e, GenericIndicatorInputCdlMorningStar).Penetration,
           e.Out_BeginIndex,
           e.Out_ValuesLength,
           e.Out_ReturnValuesInteger}
    End Function

    Public Function GetData(e As GenericIndicatorInputCdlMorningStar) As CandleStickPatternOutput
        Dim MarketData = e.garleDor.Data.OHLC(e)
        Dim DataOutput As New CandleStickPatternOutput
        ' There must be more bars than Offset; with Offset 2 that means at least 3 bars. Otherwise
        ' only the "Data not ready!" error is returned.
        If MarketData.Data.Count > e.Offset Then

            If UsesVersion2() Then

                DataOutput = GetPatterns(e, MarketData)

            Else

                e.In_LowValues = MarketData.LowValues
                e.In_HighValues = MarketData.HighValues
                e.In_OpenValues = MarketData.OpenValues
                e.In_CloseValues = MarketData.CloseValues

                ' An upper bound of Count - (1 + Offset) gives Count - Offset slots, and the end
                ' index is the last bar moved back by Offset. For example, 100 closes with Offset
                ' 2 give 98 slots and In_EndIndex 97.
                ReDim e.Out_ReturnValuesInteger(e.In_CloseValues.Count - (1 + e.Offset))
                e.In_EndIndex = MarketData.Data.Count - (1 + e.Offset)

                Dim retCode = GetIndicatorData(e)

                If retCode = Core.RetCode.Success Then

                    Call DataHelper.LoadData(
                        DataOutput,
                        MarketData,
                        e.OutputData(7),
                        e.Out_ReturnValuesInteger.Length,
                        e.Out_ReturnValuesInteger,
                        e.Offset)
                Else
                    ' The return code's name is the only error detail recorded.
                    DataOutput.Errors.Add(retCode.ToString)
                End If

            End If
            ' Flag_Color is copied after both paths, including when the return code was a failure.
            DataOutput.Flag_Color = e.Flag_Color
        Else
            DataOutput.Errors.Add("Data not ready!")
        End If
        Return DataOutput
    End Function

End Class
