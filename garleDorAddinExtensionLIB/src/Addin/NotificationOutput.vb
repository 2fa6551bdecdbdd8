Namespace Addin

    ''' <summary>
    ''' The answer of a notifier: the messages it emits.
    ''' </summary>
    <Serializable()> Public Class NotificationOutput : Inherits OutputBase

        Public Property Data As New List(Of NotificationOutputItem)

        ''' <summary>Turns a valid notification input into one message; an invalid one into its errors.</summary>
        Public Sub FromInput(e As NotificationInput)
            If e Is Nothing Then
                Errors.Add("No notification input.")
                Return
            End If
            If Not e.IsValid Then
                Errors.Add(e.Errors)
                Return
            End If
            Data.Add(New NotificationOutputItem With {
                .Title = e.Symbol,
                .Message = e.Message,
                .Source = e.StrategyID,
                .Route = e.Route,
                .System_Sound = e.Sound,
                .Email_To_Address = e.Email_To_Address})
        End Sub

    End Class

End Namespace
