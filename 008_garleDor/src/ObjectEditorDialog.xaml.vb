' Shows any object in a modal WPF window so it can be edited in the AddinSettings form.
' ShowEditorDialog builds the window, hands the object to the form, shows it, then disposes it.
' Only the OK button sets a dialog result, so the caller gets Yes for OK and No for any other way
' of closing.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public NotInheritable Class ObjectEditorDialog
    Inherits Window
    Implements IDisposable

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Call initAddinSettings()
        Topmost = True

    End Sub

#Region "Class Properties"
    Public ReadOnly Property Form As DataForm
        Get
            Return AddinSettings
        End Get
    End Property
#End Region

#Region "Class Methods"

    ''' <summary>
    ''' Uses the default title "Object Editor".
    ''' </summary>
    Public Shared Function ShowEditorDialog(ByVal e As Object) As MessageBoxResult
        Return ShowEditorDialog(e, "Object Editor")
    End Function
    Public Shared Function ShowEditorDialog(ByVal e As Object, ByVal Title As String) As MessageBoxResult
        Dim d As New ObjectEditorDialog
        With d
            .Width = 400
            .Height = 400
            .Form.ShowImportExportControlSection = Visibility.Hidden
            .Form.DataFormItem = e
            .MinHeight = 300
            .MinWidth = 300
            .Title = Title
            .WindowStyle = WindowStyle.ToolWindow
            .ResizeMode = ResizeMode.CanResizeWithGrip
            .WindowStartupLocation = WindowStartupLocation.CenterOwner
        End With
        ' ShowDialog returns False when the window closes without DialogResult being set, so
        ' Escape, Cancel and the close box all lead to No.
        Dim b = d.ShowDialog
        d.Dispose()
        If b Then
            Return MessageBoxResult.Yes
        Else
            Return MessageBoxResult.No
        End If
    End Function

    ''' <summary>
    ''' Escape closes without setting DialogResult, so the caller gets No.
    ''' </summary>
    Private Sub Dialog_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles MyBase.KeyDown
        If e.Key = Key.Escape Then Me.Close()
    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.DialogResult = True
        Me.Close()
    End Sub
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Called from the constructor after InitializeComponent, which creates the form element it
    ''' configures.
    ''' </summary>
    Private Sub initAddinSettings()
        With Me.AddinSettings
            .ShowImportExportControl = Visibility.Collapsed
            .ShowMakeDefaultButton = True
            .ShowLoadDefaultButton = True
        End With
    End Sub

    Protected Sub Dispose(ByVal disposing As Boolean)
        ' The flag makes repeat calls skip disposing the form again.
        If Not isdisposed Then
            If disposing Then
                AddinSettings.Dispose()
            End If
        End If
        isdisposed = True
    End Sub
    Private isdisposed As Boolean
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
