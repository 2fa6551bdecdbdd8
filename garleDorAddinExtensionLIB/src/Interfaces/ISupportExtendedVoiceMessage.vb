Namespace Interfaces

    ''' <summary>
    ''' An alert that adds its own text to a spoken message.
    ''' </summary>
    Public Interface ISupportExtendedVoiceMessage

        Function GetExtendedVoiceMessage() As String
    End Interface

End Namespace
