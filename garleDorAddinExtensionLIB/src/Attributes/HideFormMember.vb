Namespace Attributes

    ''' <summary>
    ''' Keeps a property off the data form the host builds from an input.
    ''' The usage name is HideFormMemberAttribute, which derives from this class, so a check for either type finds it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class HideFormMember : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class HideFormMemberAttribute : Inherits HideFormMember
    End Class

End Namespace
