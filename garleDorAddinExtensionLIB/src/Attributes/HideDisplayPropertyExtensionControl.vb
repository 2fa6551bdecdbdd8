Namespace Attributes

    ''' <summary>
    ''' Hides the property-extension control beside a property on the data form.
    ''' The usage name is HideDisplayPropertyExtensionControlAttribute, which derives from this class, so a check for either type finds it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class HideDisplayPropertyExtensionControl : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class HideDisplayPropertyExtensionControlAttribute : Inherits HideDisplayPropertyExtensionControl
    End Class

End Namespace
