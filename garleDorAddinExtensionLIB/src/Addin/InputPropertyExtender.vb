Namespace Addin

    ''' <summary>
    ''' An entry of the property-extension menu of the data form: a title, sub-entries (the list
    ''' itself) and, for a leaf, the action run on the property it was opened for. It is the menu
    ''' item's command: Execute runs ClickAction on Property.
    ''' </summary>
    Public Class InputPropertyExtender : Inherits List(Of InputPropertyExtender) : Implements ICommand

        Public Property Title As String
        Public Property ClickAction As Action(Of Data.PropertyInfoShell)
        ''' <summary>Decides whether the entry is enabled for a property; enabled when not set.</summary>
        Public Property EnabledCondition As Func(Of Data.PropertyInfoShell, Boolean)
        ''' <summary>The property the menu was opened for.</summary>
        Public Property [Property] As Data.PropertyInfoShell

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Function IsEnabled(p As Data.PropertyInfoShell) As Boolean
            Return EnabledCondition Is Nothing OrElse EnabledCondition.Invoke(p)
        End Function

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return ClickAction IsNot Nothing AndAlso IsEnabled([Property])
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            If CanExecute(parameter) Then ClickAction.Invoke([Property])
        End Sub

    End Class

End Namespace
