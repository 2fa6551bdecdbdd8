''' <summary>
''' Attribute carrying a title and a method name as two settable string properties.
''' </summary>
Public Class ActionExt
    Inherits Attribute
    Public Property Title As String

    Public Property MethodName As String

End Class
