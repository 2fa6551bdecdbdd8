Namespace Attributes

    ''' <summary>
    ''' A property whose separator the object alters (IDataFormAltersFormSeparator).
    ''' The usage name is DataFormAltersFormSeparatorAttribute, which derives from this class, so a check for either type finds it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class DataFormAltersFormSeparator : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class DataFormAltersFormSeparatorAttribute : Inherits DataFormAltersFormSeparator
    End Class

End Namespace
