Namespace Interfaces

    ''' <summary>
    ''' An object that exports its data in the formats of its filters.
    ''' </summary>
    Public Interface IExport

        Function GetExportFilters() As List(Of Abstracts.DialogFilter)
        Function SaveExport(Index As Integer, Path As String, f As List(Of Abstracts.DialogFilter)) As Boolean
    End Interface

End Namespace
