Imports garleDor.Interfaces
Imports A

''' <summary>
''' Keeps one instance per type in a shared list, created on first request through the parameterless
''' constructor. Types are compared by their full name string.
''' </summary>
Public NotInheritable Class Singleton
    Private Sub New()
    End Sub
    Private Shared _m As New List(Of Object)
    Public Shared Function Instance(ByVal r As Type) As Object
        If Not _m.Any(Function(o) o.GetType.ToString = r.ToString) Then
            _m.Add(Activator.CreateInstance(r))
        End If
        Return _m.FirstOrDefault(Function(o) o.GetType.ToString = r.ToString)
    End Function
End Class
