Namespace Interfaces

    ''' <summary>
    ''' An object whose properties the data form binds through another object.
    ''' </summary>
    Public Interface IDataFormAlternateDataBindingSource

        Function GetAlternateDataBindingSource(p As Reflection.PropertyInfo) As Object
        Function GetPropertyInfoForCustomDatabinding(SourceObject As Object, PropertyName As String) As Reflection.PropertyInfo
        Sub SetPropertyValue(PropertyName As String, Value As Object)
    End Interface

End Namespace
