Namespace Attributes

    ''' <summary>
    ''' A property whose data-form control events are handed to the object (IHandleDataFormControlEvents).
    ''' The usage name is EmitDataFormControlEventsAttribute, which derives from this class, so a check for either type finds it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class EmitDataFormControlEvents : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class EmitDataFormControlEventsAttribute : Inherits EmitDataFormControlEvents
    End Class

End Namespace
