Namespace Abstracts

    ''' <summary>A formula condition: the formula text and the conditions whose values it uses.</summary>
    <Serializable()> Public Class MarketConditionFormula
        Inherits BaseAbstract

        Public Property Formula As String
        Public Property Items As New ObjectModel.ObservableCollection(Of MarketCondition)

    End Class

End Namespace
