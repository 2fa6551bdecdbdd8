Namespace Interfaces

    ''' <summary>
    ''' An object that follows a renewal of item GUIDs.
    ''' </summary>
    Public Interface IHandleGUIDReissueEvents

        Sub Initialize()
        Sub HandleGUIDReissue(OldGUID As String, NewGUID As String)
        Sub Complete()
    End Interface

End Namespace
