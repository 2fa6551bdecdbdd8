''' <summary>
''' Indicatos
''' </summary>
''' <remarks>Database Model : GLOBAL</remarks>
Public NotInheritable Class ChartConfigurationWindow
    Implements IDisposable

#Region "Properties"


    Public ReadOnly Property Form As IndicatorConfiguration
        Get
            ' Returns the editor declared in the XAML; read its edited values only after the
            ' dialog returns True.
            Return CFG
        End Get
    End Property

#End Region

    Private Sub ButtonOK_Click(sender As Object, e As Windows.RoutedEventArgs) Handles ButtonOK.Click
        ' Setting DialogResult requires the window to have been shown with ShowDialog.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub ButtonCancel_Click(sender As Object, e As Windows.RoutedEventArgs) Handles ButtonCancel.Click
        ' False tells the caller to discard the edits in Form.
        Me.DialogResult = False
        Me.Close()
    End Sub


#Region " IDisposable Support "
    ' Suivre les appels redondants
    Private disposedValue As Boolean

    ' Pour détecter les appels redondants
    ' IDisposable
    Protected Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then

            End If

        End If
        ' Nothing is released here; the flag only records the call.
        Me.disposedValue = True
    End Sub

    ' Ce code a été ajouté par Visual Basic pour établir correctement cette fonction implémentée (modèle modifiable).
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code. Placez le code de nettoyage dans Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub ChartConfigurationWindow_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub

#End Region

End Class
