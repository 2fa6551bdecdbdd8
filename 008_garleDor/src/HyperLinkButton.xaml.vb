' A clickable link control: it keeps a Uri in the NavigateUri dependency property and, when the
' control is pressed, passes that Uri's absolute text to Process.Start so the system opens it.
' Changes to the property go through a shared callback to an instance method.
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class HyperlinkButton
    Inherits UserControl
 
    ''' <summary>
    ''' The default value is Nothing, and each change is routed to _NavigateUriChanged.
    ''' </summary>
    Public Shared ReadOnly NavigateUriProperty As DependencyProperty = DependencyProperty.Register("NavigateUri", GetType(Uri), GetType(HyperlinkButton), New PropertyMetadata(Nothing, AddressOf _NavigateUriChanged))
    Public Property TargetName As String
    Private Shared Sub _NavigateUriChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' The callback is shared, so it casts the owner back to reach its instance method.
        Dim sender As HyperlinkButton = CType(d, HyperlinkButton)
        sender.NavigateUriChanged(d, e)
    End Sub

<Bindable(True)>
Public Property NavigateUri As Uri
    Get
        Return CType(GetValue(NavigateUriProperty), Uri)
    End Get
    Set(ByVal Value As Uri)
        SetValue(NavigateUriProperty, Value)
    End Set
End Property

Friend Sub NavigateUriChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

End Sub

    Protected Sub OnClick()
        ' Precondition: NavigateUri must already hold an absolute Uri, because AbsoluteUri is read
        ' directly from it.
        Process.Start(Me.NavigateUri.AbsoluteUri)
    End Sub

    Sub New()

        InitializeComponent()


    End Sub

    Private Sub HyperlinkButton_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        ' Handles MouseDown, so a press of any mouse button opens the link.
        Me.OnClick()
    End Sub

    Private Sub HyperlinkButton_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown


    End Sub
End Class
