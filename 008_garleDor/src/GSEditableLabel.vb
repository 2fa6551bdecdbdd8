' A StackPanel that shows a Title in a Label and, when AllowEditing is set, swaps the label for a
' TextBox on double-click. Title is a dependency property, and its change callback pushes every
' new value into the label. StopEdit writes the text back to Title, substituting DefaultTitle for
' empty text, and raises OnTextChanged. Editing ends when the box loses focus, or when the mouse
' leaves the panel unless the box's selection has changed since the last edit ended. The flglost
' field carries that state between the selection, mouse-leave and stop handlers.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Public NotInheritable Class GSEditableLabel
    Inherits StackPanel : Implements IDisposable

    WithEvents _LabelControl As New Windows.Controls.Label
    WithEvents _TextboxControl As New Windows.Controls.TextBox

    Public Property AllowEditing As Boolean
    Public Property DefaultTitle As String = "Untitled"

    Private disposed As Boolean

    Public Sub New()
        ' Hidden, unlike Collapsed, keeps the box's layout space. IsEditing treats only Visible as
        ' editing.
        TextboxControl.Visibility = Windows.Visibility.Hidden
        Children.Add(TextboxControl)
        Children.Add(LabelControl)
        ' No Title has been set at construction, so this reads the registered default.
        _LabelControl.Content = Title

    End Sub
    Friend Function IsEditing() As Boolean
        Return (_TextboxControl.Visibility = Windows.Visibility.Visible)
    End Function
    Friend ReadOnly Property LabelControl As Windows.Controls.Label
        Get
            Return _LabelControl
        End Get
    End Property

    Friend ReadOnly Property TextboxControl As Windows.Controls.TextBox
        Get
            Return _TextboxControl
        End Get
    End Property

    ''' <summary>
    ''' The registered default matches the initial DefaultTitle, but the two are separate, so
    ''' changing DefaultTitle does not change the starting Title.
    ''' </summary>
    Public Shared ReadOnly TitleProperty As DependencyProperty = DependencyProperty.Register("Title", GetType(String), GetType(GSEditableLabel), New PropertyMetadata("Untitled", AddressOf _TitleChanged))

    Private Shared Sub _TitleChanged(d As System.Windows.DependencyObject, e As System.Windows.DependencyPropertyChangedEventArgs)
        ' The property is registered only for GSEditableLabel, so the cast holds for every
        ' callback.
        Dim tmp = DirectCast(d, GSEditableLabel)
        tmp.TitleChanged(d, e)

    End Sub
    <Bindable(True)> _
    Property Title As String
        Get
            Return CStr(GetValue(TitleProperty))
        End Get

        Set(value As String)
            SetValue(TitleProperty, value)
        End Set


    End Property

    Friend Sub TitleChanged(d As System.Windows.DependencyObject, e As System.Windows.DependencyPropertyChangedEventArgs)
        ' WPF does not call this for the metadata default, so the constructor copies the initial
        ' Title into the label.
        _LabelControl.Content = e.NewValue
    End Sub

    Friend Sub StartEdit()
        ' AllowEditing defaults to False, so a double-click does nothing until a caller enables
        ' it.
        If Not AllowEditing Then Exit Sub
        _LabelControl.Visibility = Windows.Visibility.Hidden
        ' The label's Object content is converted to the box's String text.
        _TextboxControl.Text = _LabelControl.Content
        _TextboxControl.Visibility = Windows.Visibility.Visible

    End Sub

    ''' <summary>
    ''' Raised after each finished edit with the committed Title, even when the text did not change.
    ''' </summary>
    Friend Event OnTextChanged(ByVal c As String)
    Dim flglost As Boolean
    Friend Sub StopEdit()
        ' The focus-loss and mouse-leave handlers both call here, so this guard keeps a second
        ' call from re-committing or raising the event twice.
        If Not IsEditing() Then Exit Sub
        flglost = False
        ' For example, clearing the box and leaving it commits "Untitled" while DefaultTitle keeps
        ' its default.
        If TextboxControl.Text = String.Empty Then TextboxControl.Text = DefaultTitle

        _TextboxControl.Visibility = Windows.Visibility.Hidden
        ' Setting Title fires TitleChanged, which updates the label before it is shown again
        ' below.
        Me.Title = TextboxControl.Text
        RaiseEvent OnTextChanged(Title)
        _LabelControl.Visibility = Windows.Visibility.Visible

    End Sub

    Private Sub _LabelControl_MouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles _LabelControl.MouseLeftButtonDown

        If e.ClickCount = 2 Then
            StartEdit()
        End If

    End Sub

    Private Sub _TextboxControl_LostFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles _TextboxControl.LostFocus
        StopEdit()
    End Sub

    ''' <summary>
    ''' After disposal the child references are gone, so this stops early. It also stops while
    ''' flglost is set, so only focus loss ends the edit then.
    ''' </summary>
    Private Sub GSEditableLabel_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        If disposed OrElse flglost Then Exit Sub
        StopEdit()
    End Sub

    Private Sub _TextboxControl_SelectionChanged(sender As Object, e As System.Windows.RoutedEventArgs) Handles _TextboxControl.SelectionChanged
        flglost = True
    End Sub
    Protected Overloads Sub Dispose(disposing As Boolean)

        If Not disposed Then

            If disposing Then
                'dispose managed resources
                _LabelControl.Content = Nothing
                ' Setting these WithEvents fields to Nothing also detaches their Handles-clause
                ' handlers.
                _TextboxControl = Nothing
                _LabelControl = Nothing

            End If
        End If
        ' Marked disposed on every call, so later calls skip the release step.
        disposed = True
    End Sub
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
