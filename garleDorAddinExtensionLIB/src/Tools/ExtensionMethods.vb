Imports System.Runtime.CompilerServices

Namespace Tools

    ''' <summary>
    ''' Extensions that turn add-in results into other results.
    ''' </summary>
    Public Module ExtensionMethods

        ''' <summary>
        ''' Turns a technical line into signals: every value for which "value Operator Value_1
        ''' (and Value_2)" holds gives a signal of the input's type, on the candle of the same time
        ''' when the chain has it.
        ''' </summary>
        <Extension()>
        Public Function ToSignals(Values As List(Of Addin.TechnicalOutputItem), Chain As Data.HistoricalDataPointChain,
                                  Comparison As Interfaces.IAddinInputComparesValuesWithOperator, Signals As Interfaces.IAddinInputSignals) As Addin.SignalOutput
            Dim r As New Addin.SignalOutput
            If Values Is Nothing Then Return r
            Dim candles As New Dictionary(Of Date, Data.HistoricalDataPoint)
            If Chain IsNot Nothing AndAlso Chain.Data IsNot Nothing Then
                For Each c In Chain.Data
                    candles(c.Date) = c
                Next
            End If
            For Each v In Values
                If Abstracts.CommonShared.CompareValues(CDec(v.Value), Comparison.Operator, CDec(Comparison.Value_1), CDec(Comparison.Value_2)) Then
                    Dim item As New Addin.SignalOutputItem(CDec(v.Value), v.Date, Signals.Signals)
                    Dim c As Data.HistoricalDataPoint = Nothing
                    If candles.TryGetValue(v.Date, c) Then item.Data = c
                    r.Add(item)
                End If
            Next
            Return r
        End Function

    End Module

End Namespace
