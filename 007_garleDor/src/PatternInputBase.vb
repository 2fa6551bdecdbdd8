''' <summary>
''' Serializable type that adds nothing to what LocalPatternInputBase defines.
''' </summary>
<Serializable>
Public Class PatternInputBase
    Inherits LocalPatternInputBase

End Class
