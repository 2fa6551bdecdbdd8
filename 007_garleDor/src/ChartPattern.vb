' Wraps a graph as a chart pattern that carries its own addin descriptor. The constructor fills
' the descriptor with a new random GUID and the pattern chart and source types. Load and Save
' extend the base XML round trip with that descriptor.
Imports garleDor.Addin

Public NotInheritable Class ChartPattern
    Inherits Graph
    Sub New()
        Me.Addin = New AddinClassInfo
        With Me.Addin
            .UniqueGUID = Guid.NewGuid.ToString
            .ChartType = AddinClassInfo.EnumChartType.Pattern
            .AddinType = AddinClassInfo.EnumAddinType.ChartPatternSource
            .ChartsMultipleSeries = False
        End With

    End Sub
    Dim _Addin As Addin.AddinClassInfo
    Public Property Addin As Addin.AddinClassInfo
        Get
            Return _Addin
        End Get
        Set(value As Addin.AddinClassInfo)
            _Addin = value
        End Set
    End Property
    Public Overrides Sub Load(e As XElement)
        MyBase.Load(e)
        ' Runs after the base load, reading into the descriptor created by the constructor under
        ' the same "AddinInfo" key that Save writes.
        Me.Addin.LoadByKey(e, "AddinInfo")

    End Sub


    Public Overrides Function Save() As XElement
        Dim e As XElement = MyBase.Save
        Abstracts.SuperSubBaseAbstract.SaveToByKey(e, "AddinInfo", Me.Addin.Save)
        Return e
    End Function


End Class
