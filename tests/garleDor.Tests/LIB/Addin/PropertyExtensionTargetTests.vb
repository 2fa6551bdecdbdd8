Imports garleDor.Abstracts
Imports garleDor.Addin
Imports Xunit

''' <summary>
''' A property extension (007's Adjust_Property_By_ScriptInput) added under the condition it extends,
''' as ConditionForm_Advanced adds it. The editor (DataForm relaying to ConditionPropertyForm, WPF) answers
''' the input's context request with the condition being edited; the test answers as the form does.
''' </summary>
Public Class PropertyExtensionTargetTests
    <Fact>
    Public Sub ATargetListHoldsTheExtendedInputsProperties()
        Dim extended As New MarketCondition With {.Input = New Global.garleDor.BidAskSizeRatioInput}
        Dim i As New Global.garleDor.Adjust_Property_By_ScriptInput
        Dim ext As New MarketCondition With {.Input = i}
        extended.Add(ext)
        AddHandler i.OnRequestAddinContext, Sub(ByRef x As AddinEditorContext) x.Current = ext
        Dim keys = i.GetCustomDataFormList(NameOf(i.Target_Property)).Select(Function(k) k.Key)
        Assert.Contains("Bid_Factor", keys)
        Assert.Contains("Ask_Factor", keys)
    End Sub
End Class
