Namespace Attributes

    ''' <summary>
    ''' Leaves a property out of the database columns of an object.
    ''' The usage name is HideDatabaseFieldAttribute, which derives from this class, so a check for either type finds it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class HideDatabaseField : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class HideDatabaseFieldAttribute : Inherits HideDatabaseField
    End Class

End Namespace
