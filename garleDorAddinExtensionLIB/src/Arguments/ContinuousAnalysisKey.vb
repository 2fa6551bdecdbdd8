Namespace Arguments

    ''' <summary>Identifies one continuous analysis: the add-in (Key) and the strategy it runs for.</summary>
    <Serializable()> Public Class ContinuousAnalysisKey

        Public Property Key As String
        Public Property StrategyID As String

        Public Sub New()
        End Sub

        Public Sub New(Key As String, StrategyID As String)
            Me.Key = Key
            Me.StrategyID = StrategyID
        End Sub

    End Class

End Namespace
