Namespace Addin

    ''' <summary>
    ''' The control a symbol selector offers the selector dialog. The dialog hands it the input
    ''' (InputState, which raises OnInputStateReady) and reads it back; the control reports edits
    ''' through NotifyFormChange (OnFormChange).
    ''' </summary>
    Public Class SymbolSelectorUserControl : Inherits UserControl

        Private _InputState As SymbolSelectorInput

        Public Event OnInputStateReady()
        Public Event OnFormChange()

        Public Property InputState As SymbolSelectorInput
            Get
                Return _InputState
            End Get
            Set(value As SymbolSelectorInput)
                _InputState = value
                If value IsNot Nothing Then RaiseEvent OnInputStateReady()
            End Set
        End Property

        Public Sub NotifyFormChange()
            RaiseEvent OnFormChange()
        End Sub

    End Class

End Namespace
