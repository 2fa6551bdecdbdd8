Namespace Attributes

    ''' <summary>
    ''' Puts a property into the database columns although its class hides all of them.
    ''' The usage name is ShowDatabaseFieldAttribute, which derives from this class, so a check for either type finds it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class ShowDatabaseField : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class ShowDatabaseFieldAttribute : Inherits ShowDatabaseField
    End Class

End Namespace
