Namespace Interfaces

    ''' <summary>
    ''' An object that lists the file filters it saves.
    ''' </summary>
    Public Interface ISaveDialogFilter

        Function GetSaveDialogFilter() As List(Of Abstracts.DialogFilter)
    End Interface

End Namespace
