Namespace Attributes

    ''' <summary>
    ''' Shows a property on the data form with its input control disabled: the value is seen, not edited.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class FormDisplayReadonly : Inherits Attribute
    End Class

End Namespace
