Namespace Provider

    ''' <summary>
    ''' The answer of a scanner provider: a table of results, the column that holds the symbol and
    ''' the number of pages the whole result has.
    ''' </summary>
    <Serializable()> Public Class ScannerProviderOutput : Inherits Addin.OutputBase

        Public Property Data As DataTable
        Public Property SymbolColumnIndex As Integer
        Public Property TotalPages As Integer = 1

        ''' <summary>The symbols of the result (the SymbolColumnIndex column), empty cells left out.</summary>
        Public Function GetSymbols() As List(Of String)
            Dim r As New List(Of String)
            If Data Is Nothing OrElse SymbolColumnIndex < 0 OrElse SymbolColumnIndex >= Data.Columns.Count Then Return r
            For Each row As DataRow In Data.Rows
                If Not IsDBNull(row(SymbolColumnIndex)) AndAlso CStr(row(SymbolColumnIndex)) <> "" Then r.Add(CStr(row(SymbolColumnIndex)))
            Next
            Return r
        End Function

    End Class

End Namespace
