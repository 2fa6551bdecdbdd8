''' <summary>
''' Serializable pattern input whose IsSafeRequest override returns True unconditionally.
''' </summary>
<Serializable()>
Public Class GenericPatternInput
    Inherits PatternInputBase

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

End Class
