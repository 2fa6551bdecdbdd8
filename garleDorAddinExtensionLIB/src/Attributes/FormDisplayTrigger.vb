Namespace Attributes

    ''' <summary>
    ''' A property whose change makes the data form ask the object for its display rules (IGenerateDataFormDisplayRules).
    ''' The usage name is FormDisplayTriggerAttribute, which derives from this class, so a check for either type finds it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class FormDisplayTrigger : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class FormDisplayTriggerAttribute : Inherits FormDisplayTrigger
    End Class

End Namespace
