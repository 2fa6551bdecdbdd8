Namespace Attributes

    ''' <summary>
    ''' Shows a button beside the property on the data form; pressing it calls the object's
    ''' IDataformSupportActionButtonResponse.ProcessActionButton with the property name.
    ''' The usage name is ActionButtonAttribute, which derives from this class.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class ActionButton : Inherits Attribute

        Public Property ToolTip As String

    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class ActionButtonAttribute : Inherits ActionButton
    End Class

End Namespace
