Namespace Addin

    ''' <summary>
    ''' The connection the host gives analysis windows (AddInAnalysisWindow); one instance serves them all.
    ''' </summary>
    Public Class AddInConnectionAnalysis : Inherits AddInConnection

        Public Sub New(Master As Object)
            MyBase.New(Master)
        End Sub

    End Class

End Namespace
