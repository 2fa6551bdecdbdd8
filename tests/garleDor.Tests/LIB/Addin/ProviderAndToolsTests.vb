Imports Xunit

Namespace AddinFramework

    Public Class ProviderAndToolsTests

        <Fact>
        Public Sub AServiceWalksThroughItsChunksAndPausesOnlyOnTrouble()
            ' The Interval read first is 0.
            Dim d As New Global.garleDor.Provider.ProviderServicesMapDetail(Global.garleDor.Provider.ProviderBase.EnumProviderServices.Quote, 25)
            Dim seen As New List(Of Integer)
            For i = 1 To 4
                seen.Add(d.Interval)
                ' With 3 as the argument, the interval counts up by one and wraps back to 0 on
                ' reaching 3, so four reads give 0, 1, 2, 0.
                d.IncrementInterval(3)
            Next
            Assert.Equal({0, 1, 2, 0}, seen)
            ' A Busy response calls for a pause and a Successful one does not.
            Assert.True(d.RequiresSleep(Global.garleDor.Provider.ProviderDataResponseStatus.EnumResponseStatus.Busy))
            Assert.False(d.RequiresSleep(Global.garleDor.Provider.ProviderDataResponseStatus.EnumResponseStatus.Successful))
        End Sub

        <Fact>
        Public Sub CatalogueAttributesTakeTheTypeOfTheirDefault()
            Dim x = XElement.Parse("<Addin ChartType=""Oscillator"" ChartsMultipleSeries=""true"" Title=""Aroon"" />")
            ' The attribute text is turned into the default's type. "Oscillator" has to come back
            ' as the same value as Own_Panel.
            Assert.Equal(Global.garleDor.Addin.AddinClassInfo.EnumChartType.Own_Panel,
                         Global.garleDor.Tools.ToolSet.LoadAttribute(x, "ChartType", Global.garleDor.Addin.AddinClassInfo.EnumChartType.Series))
            Assert.Equal(True, Global.garleDor.Tools.ToolSet.LoadAttribute(x, "ChartsMultipleSeries", False))
            ' With no default given, the raw attribute string comes back.
            Assert.Equal("Aroon", Global.garleDor.Tools.ToolSet.LoadAttribute(x, "Title"))
            ' The element has no AddinType attribute, so the given default is returned unchanged.
            Assert.Equal(Global.garleDor.Addin.AddinClassInfo.EnumAddinType.Loader,
                         Global.garleDor.Tools.ToolSet.LoadAttribute(x, "AddinType", Global.garleDor.Addin.AddinClassInfo.EnumAddinType.Loader))
        End Sub

        ' The engine merges the pooled and the pending quotes with the provider as comparer
        ' (Distinct), so a symbol in both is asked for once.
        <Fact>
        Public Sub TheProviderMergesQuotesOfTheSameSymbol()
            Dim pooled As New List(Of Global.garleDor.Abstracts.BaseAbstract) From {New Global.garleDor.Abstracts.Quote("MSFT"), New Global.garleDor.Abstracts.Quote("AAPL")}
            Dim pending As New List(Of Global.garleDor.Abstracts.BaseAbstract) From {New Global.garleDor.Abstracts.Quote("msft"), New Global.garleDor.Abstracts.Quote("IBM")}
            ' The provider compares quotes by symbol without regard to case, so "msft" drops out
            ' as a duplicate. Distinct keeps the first one seen, so the upper-case pooled quote
            ' stays, and the pooled quotes come before the pending ones.
            Dim merged = pooled.Concat(pending).Distinct(CType(New Feed, IEqualityComparer(Of Global.garleDor.Abstracts.BaseAbstract))).Cast(Of Global.garleDor.Abstracts.Quote)
            Assert.Equal({"MSFT", "AAPL", "IBM"}, merged.Select(Function(q) q.symbol))
        End Sub

        ''' <summary>
        ''' ProviderBase supplies the quote comparison itself, so an empty subclass is enough to get
        ''' an instance.
        ''' </summary>
        Private Class Feed : Inherits Global.garleDor.Provider.ProviderBase : End Class

    End Class

End Namespace
