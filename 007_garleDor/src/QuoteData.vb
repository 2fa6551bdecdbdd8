''' <summary>
''' Produces a one-point series rather than a history. It looks up the current quote for the input's
''' symbol and takes the price of the chosen quote type, stamped with the quote's time. The point is
''' drawn on the main chart panel with the input's pen. When the quote is not ready, the output
''' carries only an error and no chain. GetData forwards to the shared GetDataShared.
''' </summary>
Public NotInheritable Class QuoteData
    Inherits Addin.TechnicalBase

    Private _AddinInfo As Addin.AddinClassInfo

    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo

        Get
            ' The info object is created once and cached in the field, so every later read returns
            ' the same instance.
            If _AddinInfo Is Nothing Then
                Me._AddinInfo = New Addin.AddinClassInfo With {.Title = "[i] Quote Data Point",
                                                               .Description = "Extracts various data from level 1 , i.e bid, ask etc.",
                                                               .UniqueGUID = "A08FD367-C0CA-4718-965E-93C648C01AF6",
                                                               .Tag = "",
                                                               .UpdateURLFolder = "http://www.addinvendor.example/Install/AppFiles/",
                                                               .ChartType = Addin.AddinClassInfo.EnumChartType.Main_Panel,
                                                               .AddinType = Addin.AddinClassInfo.EnumAddinType.Technical_Study,
                                                               .Released = New Date(2017, 7, 6),
                                                               .Version = "1.0"}

            End If
            Return Me._AddinInfo
        End Get

    End Property

    Public Function GetData(e As QuoteDataInput) As Addin.TechnicalOutput
        Return GetDataShared(e)
    End Function

    Friend Shared Function GetDataShared(e As QuoteDataInput) As Addin.TechnicalOutput

        Dim _Quote As Abstracts.Quote = e.garleDor.Data.Quote(e.Symbol)
        Dim _Output As New Addin.TechnicalOutput

        ' Only the ready path adds the "Values" chain, so Data(0) exists only when no error was
        ' added.
        If _Quote.IsDataReady Then
            _Output.Data.Add(New Addin.TechnicalDataChain("Values"))
            ' Exactly one item is added per call; repeated calls do not accumulate earlier quotes.
            _Output.Data(0).Data.Add(New Addin.TechnicalOutputItem(_Quote.GetPriceFromPriceType(e.Price_Type), _Quote.DateTime))
            _Output.Data(0).Pen = e.Period_Color
        Else
            _Output.Errors.Add("Data not ready!")
        End If

        Return _Output

    End Function

End Class
