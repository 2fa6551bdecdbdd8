Namespace Attributes

    ''' <summary>
    ''' A property that the object expands into several form rows (IDataFormGenerateMultipleProperties).
    ''' The usage name is DataFormGenerateMulitplePropertiesAttribute, which derives from this class, so a check for either type finds it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class DataFormGenerateMulitpleProperties : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class DataFormGenerateMulitplePropertiesAttribute : Inherits DataFormGenerateMulitpleProperties
    End Class

End Namespace
