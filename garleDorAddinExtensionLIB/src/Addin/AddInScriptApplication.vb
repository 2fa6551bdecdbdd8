Namespace Addin

    ''' <summary>
    ''' Start and stop of a user script run from the script editor; a running script asks
    ''' IsStopRequested to end early.
    ''' </summary>
    Public Class AddInScriptApplication

        Public Event OnStartScript()
        Public Event OnStopScript()

        Private _IsStopRequested As Boolean

        Public ReadOnly Property IsStopRequested As Boolean
            Get
                Return _IsStopRequested
            End Get
        End Property

        Public Sub StartScript()
            _IsStopRequested = False
            RaiseEvent OnStartScript()
        End Sub

        Public Sub StopScript()
            _IsStopRequested = True
            RaiseEvent OnStopScript()
        End Sub

    End Class

End Namespace
