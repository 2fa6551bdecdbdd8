Namespace Interfaces

    ''' <summary>
    ''' An object that lists the file filters it opens.
    ''' </summary>
    Public Interface IOpenDialogFilter

        Function GetOpenDialogFilter() As List(Of Abstracts.DialogFilter)
    End Interface

End Namespace
