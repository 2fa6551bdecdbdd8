''' <summary>
''' Plain holder of a field's name, display name and key.
''' </summary>
Public NotInheritable Class GridManagerColumnBindArgument
    Public FieldName As String
    Public DisplayName As String
    Public FieldNameKey As String
End Class
