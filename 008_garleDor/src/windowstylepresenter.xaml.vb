''' <summary>
''' A presenter control whose only behaviour is disposal: the first Dispose clears RootGridStyle's
''' children. Every call marks the instance disposed and suppresses finalization. The Loaded handler
''' is empty.
''' </summary>
Public NotInheritable Class WindowStylePresenter : Implements IDisposable

    Private disposed As Boolean

    Protected Overloads Sub Dispose(disposing As Boolean)

        If Not (disposed) Then

            If (disposing) Then
                'dispose managed resources
                RootGridStyle.Children.Clear()
            End If
        End If
        disposed = True
    End Sub
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub WindowStylePresenter_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub

End Class
