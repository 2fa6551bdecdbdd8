Namespace Attributes

    ''' <summary>
    ''' A property whose change makes the data form redraw its form-level image.
    ''' The usage name is FormDisplayReDrawFormLevelImageTriggerAttribute, which derives from this class, so a check for either type finds it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class FormDisplayReDrawFormLevelImageTrigger : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class FormDisplayReDrawFormLevelImageTriggerAttribute : Inherits FormDisplayReDrawFormLevelImageTrigger
    End Class

End Namespace
