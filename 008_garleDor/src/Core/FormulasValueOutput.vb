Imports garleDor.Abstracts

Namespace Core
    ''' <summary>
    ''' Errors starts empty, so callers can check HasErrors before any value is set.
    ''' </summary>
    Friend Class FormulasValueOutput
        Friend Value As Double
        Friend Errors As Errors

        Public Sub New()
            Errors = New Errors
        End Sub
    End Class
End Namespace
