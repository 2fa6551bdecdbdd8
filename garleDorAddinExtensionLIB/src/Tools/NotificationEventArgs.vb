Namespace Tools

    ''' <summary>
    ''' What a notification carries (Arg).
    ''' </summary>
    Public Class NotificationEventArgs : Inherits EventArgs

        Public Sub New(Arg As Object)
            Me.Arg = Arg
        End Sub

        Public ReadOnly Property Arg As Object

    End Class

End Namespace
