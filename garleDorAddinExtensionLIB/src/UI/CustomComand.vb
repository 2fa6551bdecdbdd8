Namespace UI

    ''' <summary>
    ''' A command that runs an action (a menu item's command, say).
    ''' </summary>
    Public Class CustomComand : Implements ICommand

        ''' <summary>
        ''' Fixed at construction and may be Nothing.
        ''' </summary>
        Private ReadOnly _Action As Action

        Public Sub New(Action As Action)
            _Action = Action
        End Sub

        ''' <summary>
        ''' Never raised, since CanExecute depends only on the fixed action.
        ''' </summary>
        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            ' With no action, bound controls stay disabled.
            Return _Action IsNot Nothing
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            ' The command parameter is ignored.
            If _Action IsNot Nothing Then _Action.Invoke()
        End Sub

    End Class

End Namespace
