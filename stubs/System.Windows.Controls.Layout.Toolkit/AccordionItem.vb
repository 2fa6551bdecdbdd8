' Stand-in for the WPF Toolkit's AccordionItem (not served): a header that shows or hides the
' item's content; IsSelected is whether the content shows.
Public Class AccordionItem
    Inherits Expander

    Public Shared ReadOnly IsSelectedProperty As DependencyProperty =
        DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(AccordionItem),
            New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, Sub(d, e) DirectCast(d, AccordionItem).IsExpanded = CBool(e.NewValue)))

    Public Property IsSelected As Boolean
        Get
            Return CBool(GetValue(IsSelectedProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsSelectedProperty, value)
        End Set
    End Property

    Protected Overrides Sub OnExpanded()
        MyBase.OnExpanded()
        IsSelected = True
    End Sub

    Protected Overrides Sub OnCollapsed()
        MyBase.OnCollapsed()
        IsSelected = False
    End Sub
End Class
