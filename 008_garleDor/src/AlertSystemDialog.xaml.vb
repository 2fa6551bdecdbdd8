Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Embedded Yes/No panel. The host fills the exposed controls and listens to OnResult. The panel
''' never hides or removes itself.
''' </summary>
Public NotInheritable Class AlertSystemDialog
    Public Event OnResult(e As Boolean)

    Public ReadOnly Property Icon As Image
        Get
            Return AlertImage
        End Get
    End Property

    Public ReadOnly Property Title As TextBlock
        Get
            Return Title1
        End Get
    End Property

    Public ReadOnly Property Message As TextBlock
        Get
            Return Message1
        End Get
    End Property


    Public ReadOnly Property ButtonYes As Button
        Get
            Return btnYes
        End Get
    End Property

    Public ReadOnly Property ButtonNo As Button
        Get
            Return btnNo
        End Get
    End Property

    Public Property MessageID As String

    ''' <summary>
    ''' This Capsulates the Prozedere When End User hits Yes
    ''' Only Fire Even and Let the Calling Parener display Another Info After I'm done
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub btnYes_Click(sender As Object, e As RoutedEventArgs) Handles btnYes.Click
        ' True means Yes and False means No. Whatever follows is up to the handler.
        RaiseEvent OnResult(True)
    End Sub

    Private Sub btnNo_Click(sender As Object, e As RoutedEventArgs) Handles btnNo.Click
        RaiseEvent OnResult(False)
    End Sub
End Class
