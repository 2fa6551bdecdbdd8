Namespace Arguments

    ''' <summary>
    ''' Starts a continuous analysis: the add-in object that processes it (Processor, an
    ''' IRequestContinuousAnalysis) and the inputs by strategy it processes on each pass.
    ''' </summary>
    Public Class ContinuousAnalysisRequest
        Inherits ContinuousAnalysisKey

        Public Property Processor As Object
        Public Property Input As New System.Collections.Concurrent.ConcurrentDictionary(Of String, Addin.InputBase)

        Public Sub New()
        End Sub

        Public Sub New(Key As String, StrategyID As String)
            MyBase.New(Key, StrategyID)
        End Sub

    End Class

End Namespace
