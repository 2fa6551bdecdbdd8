Namespace Addin

    ''' <summary>
    ''' A request to let the user pick chart add-ins: the add-ins chosen so far, replaced by the
    ''' user's choice when the dialog is confirmed.
    ''' </summary>
    Public Class IndicatorSelectorRequest

        Public Property Solutions As New List(Of InputAndAddinReference)

    End Class

End Namespace
