Imports garleDor
Namespace Global.A
    Partial Friend Class ControlDependency
        Implements garleDor.Interfaces.IItemGUID
        Implements IDisposable

        Public Sub New()
            ' Every instance gets its own new GUID string as its item id.
            ItemGUID = Guid.NewGuid.ToString
        End Sub

        Friend Property ItemGUID As String Implements garleDor.Interfaces.IItemGUID.ItemGUID

        Protected Sub Dispose(disposing As Boolean)
            ' Only the first call clears the references; disposedValue is set afterwards, so later calls to
            ' Dispose do nothing.
            If Not disposedValue Then
                If disposing Then
                    ControlName = Nothing
                    DependacyName = Nothing
                    Convertor = Nothing
                End If
            End If
            disposedValue = True
        End Sub

        Public Sub Dispose() Implements System.IDisposable.Dispose
            Dispose(True)
            ' No finalizer work remains once Dispose has run.
            GC.SuppressFinalize(Me)
        End Sub
    End Class
End Namespace
