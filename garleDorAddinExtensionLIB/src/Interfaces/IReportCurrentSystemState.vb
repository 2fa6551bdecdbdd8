Namespace Interfaces

    ''' <summary>
    ''' An application part that reports its state for the system report.
    ''' </summary>
    Public Interface IReportCurrentSystemState

        Function GetSystemStateReport() As Abstracts.SystemStateReport
        Function IHaveSystemStateReport() As Boolean
    End Interface

End Namespace
