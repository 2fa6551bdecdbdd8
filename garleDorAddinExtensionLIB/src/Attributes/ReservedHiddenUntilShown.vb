Namespace Attributes

    ''' <summary>
    ''' A property the trigger configuration keeps hidden until a rule shows it.
    ''' The usage name is ReservedHiddenUntilShownAttribute, which derives from this class, so a check for either type finds it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class ReservedHiddenUntilShown : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class ReservedHiddenUntilShownAttribute : Inherits ReservedHiddenUntilShown
    End Class

End Namespace
