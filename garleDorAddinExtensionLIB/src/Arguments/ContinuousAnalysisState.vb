Namespace Arguments

    ''' <summary>The base of the state a continuous analysis keeps between passes; Key names the analysis.</summary>
    <Serializable()> Public Class ContinuousAnalysisState

        Public Property Key As String

    End Class

End Namespace
