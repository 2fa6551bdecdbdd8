Namespace Attributes

    ''' <summary>
    ''' Leaves every property of a class out of the database columns unless marked ShowDatabaseField.
    ''' The usage name is HideAllDatabaseFieldsAttribute, which derives from this class, so a check for either type finds it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)>
    Public Class HideAllDatabaseFields : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class HideAllDatabaseFieldsAttribute : Inherits HideAllDatabaseFields
    End Class

End Namespace
