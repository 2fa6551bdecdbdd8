''' <summary>
''' Price-level input whose request check always reports the request as safe.
''' </summary>
<Serializable>
Public Class LocalPriceLevelInputBase
    Inherits Addin.PriceLevelInput


    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

End Class
