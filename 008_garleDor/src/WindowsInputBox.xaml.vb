' Shows a modal WPF text-input window and returns the entered text together with the WinForms
' DialogResult of the button used. ShowInput builds a window, and ShowInputR fills the title,
' message and starting text, blocks in ShowDialog, and then copies the textbox text into the
' shared result object.
Imports System.Windows

Public Class WindowsInputBox
    Public Canceled As Boolean
    Private _Result As New WindowsInputBoxResult()

    Public Shared Function ShowInput(DialogTitle As String, Message As String, initinalInput As String) As WindowsInputBoxResult
        Dim d As New WindowsInputBox()
        Dim result = d.ShowInputR(DialogTitle, Message, initinalInput)
        d = Nothing
        Return result
    End Function

    Protected Function ShowInputR(DialogTitle As String, Message As String, initinalInput As String) As WindowsInputBoxResult
        Title = DialogTitle
        InputMessage.Content = Message
        Inputtext.Text = initinalInput
        ShowDialog()
        ' The text is copied even after Cancel, so callers must check Result before using Value.
        _Result.Value = Inputtext.Text
        Return _Result
    End Function

    Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs) Handles OKButton.Click
        _Result.Result = System.Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub OKCancel_Click(sender As Object, e As RoutedEventArgs) Handles OKCancel.Click
        _Result.Result = System.Windows.Forms.DialogResult.Cancel
        Close()
    End Sub
End Class

Public Class WindowsInputBoxResult
    Public Property Value As String
    ''' <summary>
    ''' This defaults to Cancel, so closing the window without pressing a button reads as cancelled.
    ''' </summary>
    Public Property Result As System.Windows.Forms.DialogResult = System.Windows.Forms.DialogResult.Cancel
End Class
