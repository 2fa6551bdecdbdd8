Namespace Provider

    ''' <summary>
    ''' The base of a scanner provider add-in: GetData(ScannerProviderInput-derived) answers with a
    ''' table of results (ScannerProviderOutput).
    ''' </summary>
    <Serializable()> Public MustInherit Class ScannerProvider : Inherits Addin.AddinBase
    End Class

End Namespace
