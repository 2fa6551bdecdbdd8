Namespace Provider

    ''' <summary>
    ''' The base of an on-demand data provider add-in: GetData(T) fetches a table on request.
    ''' </summary>
    <Serializable()> Public MustInherit Class OnDemandDataProvider(Of T As OnDemandDataProviderInput) : Inherits ScannerProvider

        Public MustOverride Function GetData(e As T) As OnDemandDataProviderOutput

    End Class

End Namespace
