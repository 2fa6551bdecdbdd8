Imports garleDor.Abstracts
Imports garleDor.Addin
Imports Xunit

Namespace AddinFramework

    ' The optimisation settings OptimizeDialog puts on a condition's input, carried by the XML copies
    ' the condition dialog, the back-test workspace and the back-test run make of it.
    Public Class InputOptimizationTests

        <Fact>
        Public Sub AnInputsOptimisationsSurviveItsConditionsCopy()
            Dim input As New InputBase
            input.Optimizations.Add("Addin_Weighting", New OptimizationSetting With {.PropertyName = "Addin_Weighting", .Enabled = True, .SelectedValues = New List(Of Decimal) From {1D, 2.5D}})
            Dim condition As New MarketCondition With {.Input = input}

            Dim copy = DirectCast(DirectCast(condition.Copy, MarketCondition).Input, InputBase)
            Dim s = copy.Optimizations("Addin_Weighting")
            Assert.Equal(input.Optimizations("Addin_Weighting").ItemGUID, s.ItemGUID)
            Assert.True(s.HasSettingsAndEnabled())
            Assert.Equal({1D, 2.5D}, s.SelectedValues)
        End Sub

    End Class

End Namespace
