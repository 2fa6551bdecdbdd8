Namespace Attributes

    ''' <summary>
    ''' Shows a property's label on the data form without its input control.
    ''' The usage name is FormHideInputControlAttribute, which derives from this class, so a check for either type finds it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class FormHideInputControl : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class FormHideInputControlAttribute : Inherits FormHideInputControl
    End Class

End Namespace
