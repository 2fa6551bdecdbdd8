Namespace Attributes

    ''' <summary>
    ''' Marks an add-in class that is kept only for old projects; Message tells what replaces it.
    ''' The usage name is ObsoleteAddinAttribute, which derives from this class.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)>
    Public Class ObsoleteAddin : Inherits Attribute

        Public Property Message As String

    End Class

    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)>
    Public NotInheritable Class ObsoleteAddinAttribute : Inherits ObsoleteAddin
    End Class

End Namespace
