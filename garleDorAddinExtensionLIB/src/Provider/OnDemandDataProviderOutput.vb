Namespace Provider

    ''' <summary>
    ''' The answer of an on-demand data provider: the fetched table with its columns named after the
    ''' candle fields they hold (SetData applies the input's mapping).
    ''' </summary>
    <Serializable()> Public Class OnDemandDataProviderOutput : Inherits ScannerProviderOutput

        ''' <summary>
        ''' Takes the fetched table: the column at each mapped index is named after its field. A field
        ''' whose column doesn't exist is reported in Errors; unmapped columns stay as they are.
        ''' </summary>
        Public Sub SetData(Table As DataTable, Mapping As Dictionary(Of Data.HistoricalDataPoint.EnumHistoricalDatapointFields, Integer))
            Data = Table
            If Table Is Nothing Then
                Errors.Add("No data returned.")
                Return
            End If
            If Mapping Is Nothing Then Return
            ' Several fields may point at one column (a single value series); the column keeps the first name.
            Dim named As New HashSet(Of Integer)
            For Each m In Mapping
                If m.Value < 0 OrElse m.Value >= Table.Columns.Count Then
                    Errors.Add(String.Format("Column {0} for {1} doesn't exist.", m.Value, m.Key))
                ElseIf named.Add(m.Value) AndAlso Not Table.Columns.Contains(m.Key.ToString) Then
                    Table.Columns(m.Value).ColumnName = m.Key.ToString
                End If
            Next
        End Sub

        ''' <summary>The table's rows as bars, read from the columns SetData named after their fields; a missing column or empty cell leaves its field unset.</summary>
        Public Function ToHistoricalData() As Global.garleDor.Data.HistoricalDataPointChain
            Dim r As New Global.garleDor.Data.HistoricalDataPointChain
            If Data Is Nothing Then Return r
            For Each row As DataRow In Data.Rows
                Dim p As New Global.garleDor.Data.HistoricalDataPoint
                For Each f As Global.garleDor.Data.HistoricalDataPoint.EnumHistoricalDatapointFields In [Enum].GetValues(GetType(Global.garleDor.Data.HistoricalDataPoint.EnumHistoricalDatapointFields))
                    If Not Data.Columns.Contains(f.ToString) OrElse IsDBNull(row(f.ToString)) Then Continue For
                    Dim v = row(f.ToString)
                    Select Case f
                        Case Global.garleDor.Data.HistoricalDataPoint.EnumHistoricalDatapointFields.Date : p.Date = CDate(v)
                        Case Global.garleDor.Data.HistoricalDataPoint.EnumHistoricalDatapointFields.Open : p.Open = CDbl(v)
                        Case Global.garleDor.Data.HistoricalDataPoint.EnumHistoricalDatapointFields.High : p.High = CDbl(v)
                        Case Global.garleDor.Data.HistoricalDataPoint.EnumHistoricalDatapointFields.Low : p.Low = CDbl(v)
                        Case Global.garleDor.Data.HistoricalDataPoint.EnumHistoricalDatapointFields.Close : p.Close = CDbl(v)
                        Case Global.garleDor.Data.HistoricalDataPoint.EnumHistoricalDatapointFields.Volume : p.Volume = CLng(v)
                    End Select
                Next
                r.Data.Add(p)
            Next
            Return r
        End Function

    End Class

End Namespace
