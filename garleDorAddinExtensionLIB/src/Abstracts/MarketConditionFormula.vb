Namespace Abstracts

    ''' <summary>A formula condition: the formula text and the conditions whose values it uses.</summary>
    <Serializable()> Public Class MarketConditionFormula
        Inherits BaseAbstract

        Public Property Formula As String
        Public Property Items As New ObjectModel.ObservableCollection(Of MarketCondition)

        ''' <summary>Saves the formula with its variables (the conditions whose add-ins give their values).</summary>
        Public Overrides Function Save() As XElement
            Dim x = MyBase.Save()
            x.Add(SaveItems("Items", Items))
            Return x
        End Function

        Public Overrides Sub Load(e As XElement)
            MyBase.Load(e)
            Items = New ObjectModel.ObservableCollection(Of MarketCondition)
            If e.Element("Items") IsNot Nothing Then
                For Each i In e.Element("Items").Elements
                    Items.Add(New MarketCondition(i))
                Next
            End If
        End Sub

    End Class

End Namespace
