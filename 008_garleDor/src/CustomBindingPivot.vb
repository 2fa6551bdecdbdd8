''' <summary>
''' Carries one edited value to several objects: whatever is bound to ValueProp is written to the
''' property (Item1, a PropertyInfoShell) of each target object (Item2) in DataTargets. DataForm
''' keeps the pivots of a control under the control's ControlIndexReference.ItemGUID.
''' </summary>
Public NotInheritable Class CustomBindingPivot
    Inherits FrameworkElement
    Implements IDisposable

    Public Shared ReadOnly ValuePropProperty As DependencyProperty = DependencyProperty.Register("ValueProp", GetType(Object), GetType(CustomBindingPivot), New PropertyMetadata(Nothing, AddressOf OnValuePropChanged))

    Public Property ValueProp As Object
        Get
            Return GetValue(ValuePropProperty)
        End Get
        Set(value As Object)
            SetValue(ValuePropProperty, value)
        End Set
    End Property

    Public Property DependencyPropertyReferenceGUID As String
    Public ReadOnly Property DataTargets As New List(Of Tuple(Of Object, Object))

    Private Shared Sub OnValuePropChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        For Each t In CType(d, CustomBindingPivot).DataTargets
            CType(t.Item1, Reflection.PropertyInfo).SetValue(t.Item2, e.NewValue, Nothing)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        BindingOperations.ClearAllBindings(Me)
        DataTargets.Clear()
    End Sub
End Class
