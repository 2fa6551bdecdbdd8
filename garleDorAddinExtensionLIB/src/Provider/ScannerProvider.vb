Namespace Provider

    ''' <summary>
    ''' The base of a scanner provider add-in: GetData(ScannerProviderInput-derived) answers with a
    ''' table of results (ScannerProviderOutput).
    ''' </summary>
    <Serializable()> Public MustInherit Class ScannerProvider : Inherits Addin.AddinBase

        ''' <summary>Runs the scan (the add-in's GetData, as the host calls it) and answers with a quote per symbol found.</summary>
        Public Function GetScannerResultsOnDemand(e As ScannerProviderInput) As List(Of Abstracts.Quote)
            Dim output = TryCast(CallByName(Me, "GetData", CallType.Method, e), ScannerProviderOutput)
            If output Is Nothing Then Return New List(Of Abstracts.Quote)
            Return output.GetSymbols.Select(Function(s) New Abstracts.Quote(s)).ToList
        End Function

    End Class

End Namespace
