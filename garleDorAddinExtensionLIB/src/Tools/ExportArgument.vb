Namespace Tools

    ''' <summary>
    ''' The outcome of an export: the file written, or CancelOrFailed when nothing was written (with
    ''' the reason in Errors when it failed).
    ''' </summary>
    Public Class ExportArgument

        Public Property TargetFilePath As String
        Public Property CancelOrFailed As Boolean = True
        Public Property Errors As New Abstracts.Errors

    End Class

End Namespace
