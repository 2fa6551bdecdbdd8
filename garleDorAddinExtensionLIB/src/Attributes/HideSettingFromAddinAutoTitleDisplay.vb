Namespace Attributes

    ''' <summary>
    ''' Leaves a property out of the automatic title of an add-in input.
    ''' The usage name is HideSettingFromAddinAutoTitleDisplayAttribute, which derives from this class, so a check for either type finds it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class HideSettingFromAddinAutoTitleDisplay : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class HideSettingFromAddinAutoTitleDisplayAttribute : Inherits HideSettingFromAddinAutoTitleDisplay
    End Class

End Namespace
