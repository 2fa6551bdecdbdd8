' Stand-in for the Extended WPF Toolkit's BusyIndicator (not served): shows its content; garleDor
' sets no busy state, so BusyContent is only kept.
Public Class BusyIndicator
    Inherits ContentControl

    Public Shared ReadOnly BusyContentProperty As DependencyProperty = DependencyProperty.Register("BusyContent", GetType(Object), GetType(BusyIndicator))

    Public Property BusyContent As Object
        Get
            Return GetValue(BusyContentProperty)
        End Get
        Set(value As Object)
            SetValue(BusyContentProperty, value)
        End Set
    End Property
End Class
