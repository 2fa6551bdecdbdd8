' Stand-in for the Extended WPF Toolkit's SplitButton (not served): a button showing its content,
' with an arrow beside it that opens DropDownContent below.
Imports System.Windows.Controls.Primitives

Public Class SplitButton
    Inherits ContentControl

    Public Shared ReadOnly DropDownContentProperty As DependencyProperty = DependencyProperty.Register("DropDownContent", GetType(Object), GetType(SplitButton))
    Public Shared ReadOnly IsOpenProperty As DependencyProperty =
        DependencyProperty.Register("IsOpen", GetType(Boolean), GetType(SplitButton),
            New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnIsOpenChanged))

    ''' <summary>
    ''' Click and Opened are plain CLR events in this stub, unlike the toolkit's routed events, and
    ''' no Closed event is raised.
    ''' </summary>
    Public Event Click As RoutedEventHandler
    Public Event Opened As RoutedEventHandler

    Public Sub New()
        Dim toIsOpen As New Data.Binding(NameOf(IsOpen)) With {.RelativeSource = Data.RelativeSource.TemplatedParent, .Mode = Data.BindingMode.TwoWay}

        Dim action As New FrameworkElementFactory(GetType(Button))
        action.SetValue(ContentControl.ContentProperty, New TemplateBindingExtension(ContentProperty))
        action.SetValue(Control.PaddingProperty, New TemplateBindingExtension(PaddingProperty))
        action.AddHandler(ButtonBase.ClickEvent, New RoutedEventHandler(Sub(s, e) RaiseEvent Click(Me, e)))
        Dim arrow As New FrameworkElementFactory(GetType(ToggleButton))
        arrow.SetValue(ContentControl.ContentProperty, "▾")
        arrow.SetValue(DockPanel.DockProperty, Dock.Right)
        arrow.SetBinding(ToggleButton.IsCheckedProperty, toIsOpen)
        Dim dropDown As New FrameworkElementFactory(GetType(ContentPresenter))
        dropDown.SetValue(ContentPresenter.ContentProperty, New TemplateBindingExtension(DropDownContentProperty))
        Dim dropDownPopup As New FrameworkElementFactory(GetType(Popup))
        dropDownPopup.SetValue(Popup.StaysOpenProperty, False)
        dropDownPopup.SetValue(Popup.PlacementProperty, PlacementMode.Bottom)
        dropDownPopup.SetBinding(Popup.IsOpenProperty, toIsOpen)
        dropDownPopup.AppendChild(dropDown)
        Dim root As New FrameworkElementFactory(GetType(DockPanel))
        root.AppendChild(arrow)
        root.AppendChild(dropDownPopup)
        root.AppendChild(action)
        ' Set as a local value, this template overrides any Style setter for Template, unlike the
        ' toolkit's themed template.
        Template = New ControlTemplate(GetType(SplitButton)) With {.VisualTree = root}
    End Sub

    Public Property DropDownContent As Object
        Get
            Return GetValue(DropDownContentProperty)
        End Get
        Set(value As Object)
            SetValue(DropDownContentProperty, value)
        End Set
    End Property

    Public Property IsOpen As Boolean
        Get
            Return CBool(GetValue(IsOpenProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsOpenProperty, value)
        End Set
    End Property

    Private Shared Sub OnIsOpenChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim button = DirectCast(d, SplitButton)
        If CBool(e.NewValue) Then button.OnOpened()
    End Sub

    Private Sub OnOpened()
        RaiseEvent Opened(Me, New RoutedEventArgs)
    End Sub
End Class
