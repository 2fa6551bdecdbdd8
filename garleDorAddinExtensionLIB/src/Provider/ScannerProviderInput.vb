Namespace Provider

    ''' <summary>
    ''' The input of a scanner provider; results come in pages and SelectedPage asks for one of them.
    ''' </summary>
    <Serializable()> Public Class ScannerProviderInput : Inherits Addin.InputBase

        Public Property SelectedPage As Integer = 1

        ''' <summary>A scan asks an outside service, not a symbol's data: always safe to run.</summary>
        Public Overrides Function IsSafeRequest() As Boolean
            Return True
        End Function

    End Class

End Namespace
