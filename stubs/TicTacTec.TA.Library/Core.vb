' Stand-in for TA-Lib's Core class (TicTacTec.TA.Library), written for this project: no registry
' here serves TA-Lib. It holds the functions the add-ins call by name, with their parameter shapes,
' and computes them from the indicators' textbook definitions.
Namespace TicTacTec.TA.Library

    ''' <summary>
    ''' Every function reads inputs from startIdx to endIdx and writes its results packed from index 0
    ''' of the output arrays: output i belongs to bar outBegIdx + i, and outNBElement results are
    ''' written. Bars before the lookback of a function give no result, so outBegIdx is at least the
    ''' lookback.
    ''' </summary>
    Partial Public Class Core

        Public Enum RetCode
            Success = 0
            BadParam
            OutOfRangeStartIndex
            OutOfRangeEndIndex
            NotSupported
        End Enum

        Public Enum MAType
            Sma = 0
            Ema
            Wma
            Dema
            Tema
            Trima
            Kama
            Mama
            T3
        End Enum

        ''' <summary>Checks the range; returns Success or the code to give back.</summary>
        Private Shared Function CheckRange(startIdx As Integer, endIdx As Integer, ParamArray inputs As Array()) As RetCode
            If startIdx < 0 Then Return RetCode.OutOfRangeStartIndex
            If endIdx < 0 OrElse endIdx < startIdx Then Return RetCode.OutOfRangeEndIndex
            For Each a In inputs
                If a Is Nothing OrElse a.Length <= endIdx Then Return RetCode.BadParam
            Next
            Return RetCode.Success
        End Function

        ''' <summary>
        ''' The first bar whose inputs a function reads: lookback bars before startIdx, but not before
        ''' the first bar.
        ''' </summary>
        Private Shared Function FirstRead(startIdx As Integer, lookback As Integer) As Integer
            Return Math.Max(0, startIdx - lookback)
        End Function

        ''' <summary>
        ''' Copies series(i) for the bars from max(startIdx, validFrom) to endIdx into outReal from
        ''' index 0 and sets the begin index and count.
        ''' </summary>
        Private Shared Sub Pack(series As Double(), validFrom As Integer, startIdx As Integer, endIdx As Integer,
                                ByRef outBegIdx As Integer, ByRef outNBElement As Integer, outReal As Double())
            Dim first = Math.Max(startIdx, validFrom)
            outBegIdx = 0
            outNBElement = 0
            If first > endIdx Then Return
            For i = first To endIdx
                outReal(i - first) = series(i)
            Next
            outBegIdx = first
            outNBElement = endIdx - first + 1
        End Sub

    End Class

End Namespace
