Imports System.ComponentModel.DataAnnotations
Imports garleDor.Addin
Imports garleDor.Data
Imports TicTacTec.TA.Library
<Serializable()>
Public NotInheritable Class GenericIndicatorInputCdlXSideGap3Methods
    Inherits LocalGenericPatternInput

    Private _Offset As Integer
    <Display(Description:="Specifies starting position of historical candle search for pattern. Zero denotes current candle.")>
    Public Property Offset As Integer
        Get
            ' Because the setter clamps, a stored offset is never negative, and an unset offset
            ' stays at its default of 0.
            Return _Offset
        End Get
        Set(value As Integer)
            ' Negative offsets become 0.
            If value < 0 Then value = 0

            _Offset = value
        End Set
    End Property

End Class

<Serializable()>
Public NotInheritable Class GenericIndicatorLoaderCdlXSideGap3Methods
    Inherits GenericPatternLoader

    ''' <summary>
    ''' A loader that is constructed this way carries the pattern's base name before any data
    ''' request.
    ''' </summary>
    Sub New()
        Me.AddinBaseName = "CdlXSideGap3Methods"
    End Sub

    ''' <summary>
    ''' Same order as morning star minus penetration. TA-Lib's CdlXSideGap3Methods takes no optional
    ''' parameter.
    ''' </summary>
    Friend Overrides Function GetParameterArray(e As GenericPatternInput) As Object
        ' The entries are positional: two input indexes, four price arrays, then three output
        ' slots, so reordering them shifts every argument.
        Return {e.In_StartIndex, _
                e.In_EndIndex, _
                e.In_OpenValues, _
                e.In_HighValues, _
                e.In_LowValues, _
                 e.In_CloseValues, _
                 e.Out_BeginIndex, _
                 e.Out_ValuesLength, _
                 e.Out_ReturnValuesInteger}
    End Function

    Public Function GetData(e As GenericIndicatorInputCdlXSideGap3Methods) As CandleStickPatternOutput
        ' The OHLC series is fetched before the length check, so the check compares against the
        ' bars actually returned.
        Dim MarketData = e.garleDor.Data.OHLC(e)
        Dim DataOutput As New CandleStickPatternOutput
        ' Needs at least Offset + RequiredCandles bars, stricter than the morning star check.
        If MarketData.Data.Count >= (e.Offset + RequiredCandles) Then

            If UsesVersion2() Then

                ' On this path the returned object replaces the empty output, and the input arrays
                ' on e are left unset.
                DataOutput = GetPatterns(e, MarketData)

            Else

                e.In_LowValues = MarketData.LowValues
                e.In_HighValues = MarketData.HighValues
                e.In_OpenValues = MarketData.OpenValues
                e.In_CloseValues = MarketData.CloseValues

                ' Upper bound Count-(1+Offset) gives Count-Offset slots. For example, 50 bars with
                ' Offset 0 gives 50 slots and an end index of 49.
                ReDim e.Out_ReturnValuesInteger(e.In_CloseValues.Count - (1 + e.Offset))
                ' The offset moves the last analysed bar back, so 50 bars with Offset 2 give an
                ' end index of 47 and a 48-slot result array.
                e.In_EndIndex = MarketData.Data.Count - (1 + e.Offset)

                Dim retCode = GetIndicatorData(e)

                If retCode = Core.RetCode.Success Then

                    ' The array length and the offset are both passed on, so the loaded results
                    ' stay aligned with the shifted bars.
                    Call DataHelper.LoadData(
                        DataOutput,
                        MarketData,
                        e.OutputData(6),
                        e.Out_ReturnValuesInteger.Length,
                        e.Out_ReturnValuesInteger,
                        e.Offset)
                Else
                    ' A failed call leaves no pattern data, and only the library's return code
                    ' name is recorded.
                    DataOutput.Errors.Add(retCode.ToString)
                End If

            End If
            ' Set on both paths, including the version 2 result.
            DataOutput.Flag_Color = e.Flag_Color
        Else
            DataOutput.Errors.Add("Data not ready!")
        End If
        ' The same object is returned on every path, so callers tell failure from success by its
        ' Errors list.
        Return DataOutput
    End Function


End Class
