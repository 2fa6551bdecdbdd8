Namespace Provider

    ''' <summary>
    ''' The input of an on-demand data provider: besides the request, which column of the fetched
    ''' table holds which candle field (DatatableMapping).
    ''' </summary>
    <Serializable()> Public Class OnDemandDataProviderInput : Inherits ScannerProviderInput

        <Attributes.HideFormMember()> Public Property DatatableMapping As New Dictionary(Of Data.HistoricalDataPoint.EnumHistoricalDatapointFields, Integer)

    End Class

End Namespace
