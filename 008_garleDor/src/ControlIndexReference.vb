''' <summary>
''' What DataForm keeps in an input control's Tag: the property it edits (ControlName), the
''' control's dependency property that is bound to it, the converter between the two, and the
''' ItemGUID that ties the control to its CustomBindingPivots.
''' </summary>
Public NotInheritable Class ControlIndexReference
    Public Property ControlName As String
    Public Property DependacyName As DependencyProperty
    Public Property Convertor As IValueConverter
    Public Property ItemGUID As String = Guid.NewGuid.ToString
End Class
