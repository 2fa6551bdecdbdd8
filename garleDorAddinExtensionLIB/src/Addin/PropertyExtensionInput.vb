Namespace Addin

    ''' <summary>
    ''' The input of a PropertyExtensionBase add-in, which writes a value into a property
    ''' (Target_Property) of another add-in's input: that of the condition its own sits under. While it
    ''' is edited, it asks the editor for the condition it belongs to (GetAddinEditorContext) to offer
    ''' the properties of that input it can write.
    ''' </summary>
    <Serializable()> Public Class PropertyExtensionInput : Inherits InputBase : Implements Interfaces.IRequestAddinEditorContext, Interfaces.ICreateCustomDataFormList

        ''' <summary>How the condition that feeds the extension is validated; the host hands it on with the condition request.</summary>
        Public Enum EnumPropertyExtensionInputBehavior
            None = 0
        End Enum

        <Attributes.GeneratesCustomListOnDataForm()> Public Property Target_Property As String

        Public Property Validation_Behavior As EnumPropertyExtensionInputBehavior

        ''' <summary>The property Target_Property names on the input it extends (the edited condition's parent's), or Nothing.</summary>
        <Attributes.HideFormMember(), Xml.Serialization.XmlIgnore()>
        Public ReadOnly Property Target_PropertyInfo As Reflection.PropertyInfo
            Get
                Dim c = GetAddinEditorContext()
                If c.Current?.Parent?.Input Is Nothing OrElse String.IsNullOrEmpty(Target_Property) Then Return Nothing
                Return c.Current.Parent.Input.GetType.GetProperty(Target_Property)
            End Get
        End Property

        <NonSerialized()> Public Event OnRequestAddinContext(ByRef obj As AddinEditorContext) Implements Interfaces.IRequestAddinEditorContext.OnRequestAddinContext

        ''' <summary>The condition being edited, as the data form's listeners fill it in.</summary>
        Public Function GetAddinEditorContext() As AddinEditorContext Implements Interfaces.IRequestAddinEditorContext.GetAddinEditorContext
            Dim r As New AddinEditorContext
            RaiseEvent OnRequestAddinContext(r)
            Return r
        End Function

        ''' <summary>True when this extension can write the property: by default a writable numeric property.</summary>
        Public Overridable Function CanExtendProperty(p As Reflection.PropertyInfo) As Boolean
            If p Is Nothing OrElse Not p.CanWrite Then Return False
            Select Case Type.GetTypeCode(p.PropertyType)
                Case TypeCode.Decimal, TypeCode.Double, TypeCode.Single, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' The choices of Target_Property: the properties of the input it extends (that of the edited
        ''' condition's parent) this extension can write (name, title). Other properties have no list.
        ''' </summary>
        Public Overridable Function GetCustomDataFormList(PropertyName As String) As List(Of KeyValuePair(Of String, String)) Implements Interfaces.ICreateCustomDataFormList.GetCustomDataFormList
            Dim r As New List(Of KeyValuePair(Of String, String))
            If PropertyName <> NameOf(Target_Property) Then Return r
            Dim c = GetAddinEditorContext()
            If c.Current?.Parent?.Input Is Nothing Then Return r
            For Each p In c.Current.Parent.Input.GetType.GetProperties.Where(Function(x) CanExtendProperty(x))
                r.Add(New KeyValuePair(Of String, String)(p.Name, p.Name.Replace("_", " ")))
            Next
            Return r
        End Function

    End Class

End Namespace
