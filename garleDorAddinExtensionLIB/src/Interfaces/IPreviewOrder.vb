Namespace Interfaces

    ''' <summary>
    ''' A view that previews an order and hears when the preview is done.
    ''' </summary>
    Public Interface IPreviewOrder
        Sub OnComplete(e As Abstracts.PreviewOrderArgument)
    End Interface

End Namespace
