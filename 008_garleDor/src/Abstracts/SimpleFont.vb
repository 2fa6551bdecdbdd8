' Serializable data holders: a font with family, size and style flags, and a database request
' holding a location, SQL text and password set by one constructor.
Namespace Abstracts
<Serializable>
Public NotInheritable Class SimpleFont : Inherits BaseAbstract
    Public Property FontFamily As String
    Public Property FontSize As Double
    Public Property Bold As Boolean
    Public Property Italic As Boolean
End Class
<Serializable>
Public NotInheritable Class DatabaseArgument
    Friend sql As String
    Friend dblocation As String
    Friend password As String
    Public Sub New(Optional dblocation As String = Nothing, Optional sql As String = Nothing, Optional password As String = Nothing)
        Me.dblocation = dblocation : Me.password = password : Me.sql = sql
    End Sub
End Class
End Namespace
