Imports Xunit

Namespace AddinFramework

    ''' <summary>An add-in input of the kind an add-in assembly defines (Friend, so xunit does not scan it).</summary>
    Friend Class SampleSignalInput : Inherits Global.garleDor.Addin.SignalInput
        ''' <summary>
        ''' The default of 14 is set to 20 below, so the round trip has to carry the saved value,
        ''' not fall back to the default.
        ''' </summary>
        Public Property Period As Integer = 14
        Public Property Threshold As Decimal
        Public Property Signal As Global.garleDor.Addin.SignalOutputItem.EnumSignalType
    End Class

    Public Class AddinInputTests

        <Fact>
        Public Sub AnInputIsSavedAndLoadedAgainAsItsOwnClass()
            Dim info As New Global.garleDor.Addin.AddinClassInfo With {
                .Title = "[i] Sample", .UniqueGUID = "5A3C", .AddinType = Global.garleDor.Addin.AddinClassInfo.EnumAddinType.Strategy_Signal}
            Dim input As New SampleSignalInput With {.Symbol = "IBM", .Period = 20, .Threshold = 1.5D,
                .Signal = Global.garleDor.Addin.SignalOutputItem.EnumSignalType.SellSignal}
            ' Save writes the add-in info and the input together. Load must then make a
            ' SampleSignalInput again, a Friend type of this test assembly, so the concrete type
            ' has to be recoverable from what Save wrote.
            Dim saved = New Global.garleDor.Addin.InputAndAddinReference(info, input).Save()

            Dim back As New Global.garleDor.Addin.InputAndAddinReference
            back.Load(XElement.Parse(saved.ToString))

            Dim loaded = Assert.IsType(Of SampleSignalInput)(back.Input)
            Assert.Equal("IBM", loaded.Symbol)
            Assert.Equal(20, loaded.Period)
            Assert.Equal(1.5D, loaded.Threshold)
            ' Strategy_Signal and SellSignal were saved, while Signals and Sell are expected. The
            ' asserts compare enum values, so each pair has to share a value or be mapped on load.
            Assert.Equal(Global.garleDor.Addin.SignalOutputItem.EnumSignalType.Sell, loaded.Signal)
            Assert.Equal("5A3C", back.Addin.UniqueGUID)
            Assert.Equal(Global.garleDor.Addin.AddinClassInfo.EnumAddinType.Signals, back.Addin.AddinType)
        End Sub

        <Fact>
        Public Sub EveryAddinTypeNameLandsInABucketTheProgramLists()
            ' Each enum name other than None must parse to the same number as some bucket here. An
            ' alias passes because the comparison is by number, so a member with a new value fails
            ' this test until a bucket is listed for it.
            Dim buckets = {"AnalysisWindow", "DataMiner", "CustomWindow", "PropertyExtension", "CandleStickPatternBuilder",
                "FinancialModelSolution", "ProgramAddin", "QuoteSignalsGenerator", "ScannerProvider", "OnDemandDataProvider",
                "PriceLevelsProvider", "Signals", "SymbolSelector", "Technicals", "Triggers", "Utility", "ChartPatterns", "Box"}
            Dim t = GetType(Global.garleDor.Addin.AddinClassInfo.EnumAddinType)
            ' A bucket name the enum lacks makes Enum.Parse throw, which fails the test.
            Dim listed = buckets.Select(Function(b) CInt([Enum].Parse(t, b))).ToList
            For Each name In [Enum].GetNames(t).Where(Function(n) n <> "None")
                Assert.True(listed.Contains(CInt([Enum].Parse(t, name))), name & " has no bucket")
            Next
        End Sub

        <Fact>
        Public Sub DisplayRulesShowWhatIsOnAndHideWhatIsOff()
            Dim rule As New Global.garleDor.Rules.DataFormDisplayRule
            ' A True flag puts the names in ShowProperties and a False flag puts them in
            ' HideProperties. Invert then swaps the two lists whole.
            rule.AddToogleType("Output_Value", True)
            rule.AddToogleType(New List(Of String) From {"Value_1", "Value_2"}, False)
            Assert.Equal({"Output_Value"}, rule.ShowProperties)
            Assert.Equal({"Value_1", "Value_2"}, rule.HideProperties)
            rule.Invert()
            Assert.Equal({"Value_1", "Value_2"}, rule.ShowProperties)
            Assert.Equal({"Output_Value"}, rule.HideProperties)
        End Sub

    End Class

End Namespace
