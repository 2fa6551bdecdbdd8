Namespace Attributes

    ''' <summary>
    ''' Keeps a property off the data form when the input is configured as a condition.
    ''' The usage name is HidesAtConditionConfigurationAttribute, which derives from this class, so a check for either type finds it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class HidesAtConditionConfiguration : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class HidesAtConditionConfigurationAttribute : Inherits HidesAtConditionConfiguration
    End Class

End Namespace
