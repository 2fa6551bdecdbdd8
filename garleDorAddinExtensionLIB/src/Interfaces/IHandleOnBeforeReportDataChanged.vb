Namespace Interfaces

    ''' <summary>
    ''' An object told before its report data changes.
    ''' </summary>
    Public Interface IHandleOnBeforeReportDataChanged

        Sub OnBeforeReportDataChanged()
    End Interface

End Namespace
