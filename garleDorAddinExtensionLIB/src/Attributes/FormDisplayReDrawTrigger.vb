Namespace Attributes

    ''' <summary>
    ''' A property whose change makes the data form redraw itself.
    ''' The usage name is FormDisplayReDrawTriggerAttribute, which derives from this class, so a check for either type finds it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class FormDisplayReDrawTrigger : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class FormDisplayReDrawTriggerAttribute : Inherits FormDisplayReDrawTrigger
    End Class

End Namespace
