' Supplies on-demand Quandl price data. GetData turns a QuandlOnDemandInput into request settings,
' downloads the dataset as CSV through the Quandl client, and loads the parsed table into an
' output using the input's DatatableMapping. Download errors and any exception are collected in
' the output's Errors instead of being thrown.
Imports garleDor.Addin
Imports garleDor.EIA

Public NotInheritable Class QuandlOnDemandProvider
    Inherits garleDor.Provider.OnDemandDataProvider(Of QuandlOnDemandInput)

    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Dim AddinItem As New AddinClassInfo With {.Title = "[i] Quandl - On Demand Data Provider", .Description = "Provides full access to quandl datasets."}
            AddinItem.UniqueGUID = "4169DB6D-E2E0-4AB8-B6C2-7F1315A8502A"
            AddinItem.AddinType = AddinClassInfo.EnumAddinType.DataProviderAddin
            AddinItem.Released = New Date(2016, 4, 25)
            Return AddinItem
        End Get
    End Property

    Public Overrides Function GetData(e As QuandlOnDemandInput) As Provider.OnDemandDataProviderOutput

        Dim DataOutput As New Provider.OnDemandDataProviderOutput()
        Try
            ' = Nothing is also true for an empty string, so a blank API_Key falls back to
            ' Base_API_Key.
            Dim quandlClient As New Quandl(If(e.API_Key = Nothing, e.Base_API_Key, e.API_Key))
            Dim settings As New Dictionary(Of String, String)

            ' The default is written back into the input, so the caller's object holds 365
            ' afterwards.
            If e.Limit = 0 Then e.Limit = 365

            e.End_Date = Now()
            ' Start is the earlier of 365 days back and one calendar year back. When that year
            ' spans a leap day, AddYears(-1) is 366 days back and is chosen. Neither date is added
            ' to settings.
            e.Start_Date = New Date(Math.Min((e.End_Date.AddDays(-365)).Ticks, (e.End_Date.AddYears(-1)).Ticks))

            settings.Add("limit", e.Limit)
            ' Sends the collapse member name, for example weekly for Bar1W.
            settings.Add("collapse", e.GetCollaspeCode.ToString)
            settings.Add("transformation", "normalize")
            settings.Add("sort_order", "asc")

            Dim raw = quandlClient.GetRawData(e.Dataset_Code, settings, Quandl.EnumQuandlDataFormats.csv)

            ' On error the table is not built, and the client's errors are copied over instead.
            If raw.Errors.HasErrors Then
                DataOutput.Errors.Add(raw.Errors)
            Else
                DataOutput.SetData(DataHelper.CSVToDataTable(raw.Data, True), e.DatatableMapping)
            End If
        Catch ex As Exception
            DataOutput.Errors.Add(ex)
        End Try

        Return DataOutput

    End Function

End Class
