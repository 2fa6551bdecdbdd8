Namespace Attributes

    ''' <summary>
    ''' A property whose choices come from the object's ICreateCustomDataFormList.GetCustomDataFormList.
    ''' The usage name is GeneratesCustomListOnDataFormAttribute, which derives from this class, so a check for either type finds it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class GeneratesCustomListOnDataForm : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class GeneratesCustomListOnDataFormAttribute : Inherits GeneratesCustomListOnDataForm
    End Class

End Namespace
