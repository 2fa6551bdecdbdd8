Namespace Abstracts

    ''' <summary>A named strategy (condition tree) an order form keeps under Key, e.g. "Order" or "Cancel".</summary>
    <Serializable()> Public Class MarketConditionSettingReference
        Inherits BaseAbstract

        ''' <summary>
        ''' Keeps a titled strategy condition tree under the inherited Key and round-trips it
        ''' through XML: Save writes the strategy's own element under "Strategy" only when one is
        ''' set.
        ''' </summary>
        Public Property Title As String
        Public Property Strategy As MarketCondition

        Public Sub New()
        End Sub

        Public Sub New(Key As String, Title As String, Strategy As MarketCondition)
            Me.Key = Key
            Me.Title = Title
            Me.Strategy = Strategy
        End Sub

        ''' <summary>
        ''' Loading in the constructor fills the base fields and Strategy before first use.
        ''' </summary>
        Public Sub New(e As XElement)
            Load(e)
        End Sub

        Public Overrides Function Save() As XElement
            Dim x = MyBase.Save()
            If Strategy IsNot Nothing Then SaveToByKey(x, "Strategy", Strategy.Save)
            Return x
        End Function

        Public Overrides Sub Load(e As XElement)
            MyBase.Load(e)
            Dim s = GetLoadByKey(e, "Strategy")
            ' A missing "Strategy" entry leaves Strategy as Nothing, replacing any earlier tree.
            Strategy = If(s Is Nothing, Nothing, New MarketCondition(s))
        End Sub

    End Class

End Namespace
