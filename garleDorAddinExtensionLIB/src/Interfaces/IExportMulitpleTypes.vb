Namespace Interfaces

    ''' <summary>
    ''' An object that exports its data in several file types.
    ''' </summary>
    Public Interface IExportMulitpleTypes

        Function GetSaveDialogFilter() As List(Of Abstracts.DialogFilter)
        Function SaveExportData(Path As String, FilterIndex As Integer) As Boolean
    End Interface

End Namespace
