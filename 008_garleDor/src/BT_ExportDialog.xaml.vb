' Shows a BackTestExportConfiguration in a DataForm so the user can edit it. OK only closes the
' window when the configuration passes IsValid; it then saves the current settings as defaults and
' sets Result to OK. Cancel, or closing the window any other way, leaves Result at Cancel.
' Disposing the dialog also disposes the configuration that was passed in, so the caller must
' finish with it first.
Imports System.Windows
Imports System.Windows.Forms
Imports garleDor.Interfaces

Partial Public Class BT_ExportDialog
    Implements IDisposable
    Sub New(c As BackTestExportConfiguration)


        InitializeComponent()
        Me.Width = 500
        Me.Height = 500
        Me.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        Me.LayoutInner.Margin = New Windows.Thickness(8)
        ExportConfig = c
        DataForm.ShowImportExportControlSection = Windows.Visibility.Hidden
        DataForm.LoadAnyPublicProperty = True
        ' The item is assigned after ExportConfig is stored, because the form binds to that field.
        DataForm.DataFormItem = ExportConfig
        DataForm.LoadDefaultSettings()

        DataForm.HideMakeDefaultSavedMessage = True
        GridDataForm.Children.Add(DataForm)

    End Sub
    ''' <summary>
    ''' The field initializer runs before the constructor body, so DataForm already exists when New
    ''' configures it.
    ''' </summary>
    Dim DataForm As New DataForm
    Private ExportConfig As BackTestExportConfiguration
    Private Sub btnOK_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnOK.Click
        ' IsValid rebuilds Errors each time, so the message lists only the current problems, and
        ' the dialog stays open for correction.
        If Not ExportConfig.IsValid Then
            Forms.MessageBox.Show(String.Join(vbNewLine, ExportConfig.Errors.Select(Function(ee) ee.Problem).ToArray))
        Else
            ' Defaults are saved only once validation passes.
            DataForm.MakeDefault()
            Result = Forms.DialogResult.OK
            Me.Close()
        End If

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnCancel.Click
        Result = Forms.DialogResult.Cancel
        Me.Close()

    End Sub

    ''' <summary>
    ''' Starts as Cancel, so closing the window through its frame reports a cancel.
    ''' </summary>
    Public Property Result As DialogResult = Forms.DialogResult.Cancel

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                DataForm.DataFormItem = Nothing
                DataForm.Dispose()
                ' This releases the configuration's back-test references, so the caller cannot
                ' rely on them after disposing the dialog.
                ExportConfig.Dispose()
            End If

        End If
        ' This is set even when disposing is False, so every later Dispose call does nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class
