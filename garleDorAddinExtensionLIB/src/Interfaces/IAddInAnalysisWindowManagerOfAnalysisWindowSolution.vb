Namespace Interfaces

    ''' <summary>
    ''' An analysis window that lists analysis solutions.
    ''' </summary>
    Public Interface IAddInAnalysisWindowManagerOfAnalysisWindowSolution

        Property AnalysisWindowSolutions As List(Of Addin.AddinClassInfo)
    End Interface

End Namespace
