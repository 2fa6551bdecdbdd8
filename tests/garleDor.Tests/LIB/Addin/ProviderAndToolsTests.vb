Imports Xunit

Namespace AddinFramework

    Public Class ProviderAndToolsTests

        <Fact>
        Public Sub AServiceWalksThroughItsChunksAndPausesOnlyOnTrouble()
            Dim d As New Global.garleDor.Provider.ProviderServicesMapDetail(Global.garleDor.Provider.ProviderBase.EnumProviderServices.Quote, 25)
            Dim seen As New List(Of Integer)
            For i = 1 To 4
                seen.Add(d.Interval)
                d.IncrementInterval(3)
            Next
            Assert.Equal({0, 1, 2, 0}, seen)
            Assert.True(d.RequiresSleep(Global.garleDor.Provider.ProviderDataResponseStatus.EnumResponseStatus.Busy))
            Assert.False(d.RequiresSleep(Global.garleDor.Provider.ProviderDataResponseStatus.EnumResponseStatus.Successful))
        End Sub

        <Fact>
        Public Sub CatalogueAttributesTakeTheTypeOfTheirDefault()
            Dim x = XElement.Parse("<Addin ChartType=""Oscillator"" ChartsMultipleSeries=""true"" Title=""Aroon"" />")
            Assert.Equal(Global.garleDor.Addin.AddinClassInfo.EnumChartType.Own_Panel,
                         Global.garleDor.Tools.ToolSet.LoadAttribute(x, "ChartType", Global.garleDor.Addin.AddinClassInfo.EnumChartType.Series))
            Assert.Equal(True, Global.garleDor.Tools.ToolSet.LoadAttribute(x, "ChartsMultipleSeries", False))
            Assert.Equal("Aroon", Global.garleDor.Tools.ToolSet.LoadAttribute(x, "Title"))
            Assert.Equal(Global.garleDor.Addin.AddinClassInfo.EnumAddinType.Loader,
                         Global.garleDor.Tools.ToolSet.LoadAttribute(x, "AddinType", Global.garleDor.Addin.AddinClassInfo.EnumAddinType.Loader))
        End Sub

    End Class

End Namespace
