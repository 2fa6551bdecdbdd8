Namespace Provider

    ''' <summary>
    ''' A shared notification channel: SendNotification raises OnNotification for every listener
    ''' (the linked symbol headers use one to pass a symbol to each other).
    ''' </summary>
    Public Class EventHandlerManager

        Public Event OnNotification As EventHandler(Of Tools.NotificationEventArgs)

        Public Sub SendNotification(Arg As Object)
            RaiseEvent OnNotification(Me, New Tools.NotificationEventArgs(Arg))
        End Sub

    End Class

End Namespace
