' Shows a modal WPF window where the user picks how a script watches files and whether debug
' information is included, and returns the choice as a tuple of a WinForms DialogResult and a new
' ScriptBase. ShowDialogResult builds a window and calls ShowInputR, which preselects the radio
' button for the given mode, fills the title, message and checkbox, and then blocks in ShowDialog.
' Each button sets Canceled first and then calls GenerateResultTuple, which reads that flag, so
' the flag must be set before that call.
Imports System.Windows
Imports garleDor.Scripting

Public Class FormFileWatchModeSelector
    Public Canceled As Boolean
    Private _Result As Tuple(Of System.Windows.Forms.DialogResult, ScriptBase) = Nothing
    Private _Value As ScriptBase.EnumScriptWatcherMode

    Public Shared Function ShowDialogResult(DialogTitle As String, Message As String, t As ScriptBase.EnumScriptWatcherMode, IncludeDebugInformation As Boolean) As Tuple(Of System.Windows.Forms.DialogResult, ScriptBase)
        Dim d As New FormFileWatchModeSelector()
        Dim result = d.ShowInputR(DialogTitle, Message, t, IncludeDebugInformation)
        d = Nothing
        Return result
    End Function

    Protected Function ShowInputR(DialogTitle As String, Message As String, t As ScriptBase.EnumScriptWatcherMode, IncludeDebugInformation As Boolean) As Tuple(Of System.Windows.Forms.DialogResult, ScriptBase)
        ' The radio buttons are not in mode order: FileWatch_1 stands for watchfolder_recursive
        ' and FileWatch_2 for watchfolder, and GenerateResultTuple uses the same mapping.
        Select Case t
            Case ScriptBase.EnumScriptWatcherMode.watchfile
                FileWatch_0.IsChecked = True
            Case ScriptBase.EnumScriptWatcherMode.watchfolder
                FileWatch_2.IsChecked = True
            Case ScriptBase.EnumScriptWatcherMode.watchfolder_recursive
                FileWatch_1.IsChecked = True
        End Select

        Title = DialogTitle
        InputMessage.Content = Message
        _Value = t
        chkEnabledDebugging.IsChecked = IncludeDebugInformation
        ShowDialog()

        ' This is still Nothing if the window is closed without either button, so callers then get
        ' Nothing instead of a Cancel tuple.
        Return _Result
    End Function

    Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs) Handles OKButton.Click
        Canceled = False
        _Result = GenerateResultTuple()
        Close()
    End Sub


    Private Function GenerateResultTuple() As Tuple(Of System.Windows.Forms.DialogResult, ScriptBase)
        Dim res As System.Windows.Forms.DialogResult
        Dim u = New ScriptBase
        u.WatchMode = _Value
        ' On cancel, the ScriptBase keeps the incoming mode and the debug checkbox is not read.
        If Canceled Then
            res = System.Windows.Forms.DialogResult.Cancel
        Else
            ' Each check can overwrite the one before, so if several were checked, the last one
            ' wins.
            If FileWatch_0.IsChecked Then u.WatchMode = ScriptBase.EnumScriptWatcherMode.watchfile
            If FileWatch_1.IsChecked Then u.WatchMode = ScriptBase.EnumScriptWatcherMode.watchfolder_recursive
            If FileWatch_2.IsChecked Then u.WatchMode = ScriptBase.EnumScriptWatcherMode.watchfolder
            res = System.Windows.Forms.DialogResult.OK
            u.IncludeDebugInformation = chkEnabledDebugging.IsChecked.Value
        End If
        Return New Tuple(Of System.Windows.Forms.DialogResult, ScriptBase)(res, u)
    End Function

    Private Sub OKCancel_Click(sender As Object, e As RoutedEventArgs) Handles OKCancel.Click
        Canceled = True
        _Result = GenerateResultTuple()
        Close()
    End Sub
End Class
