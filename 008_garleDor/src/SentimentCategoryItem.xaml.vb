' User control that shows a catalyst title in Label1 and exposes two bindable dependency
' properties, Title and PivotDate. WPF invokes shared callbacks when either property changes; each
' callback casts the sender back to this control and forwards to an instance handler. For Title,
' that handler writes the new value into the label. PivotDate's handler does nothing, and its CLR
' setter also copies the value into _m_PivotDate.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Public NotInheritable Class SentimentCategoryItem
    Inherits UserControl

    ''' <summary>
    ''' WPF does not call the changed callback for the default "New Catalyst", so the constructor
    ''' copies the initial Title into Label1.
    ''' </summary>
    Public Shared ReadOnly TitleProperty As DependencyProperty =
        DependencyProperty.Register("Title", GetType(String), GetType(SentimentCategoryItem), New PropertyMetadata("New Catalyst", New PropertyChangedCallback(AddressOf _TitleChanged)))

    ''' <summary>
    ''' Now is evaluated once, when this shared field is initialized, so every instance gets that
    ''' same moment as its default instead of its own creation time.
    ''' </summary>
    Public Shared ReadOnly PivotDateProperty As DependencyProperty =
        DependencyProperty.Register("PivotDate", GetType(DateTime), GetType(SentimentCategoryItem), New PropertyMetadata(Now, New PropertyChangedCallback(AddressOf _PivotDateChanged)))


    ''' <summary>
    ''' Only the CLR setter updates this field. Bindings and direct SetValue calls change PivotDate
    ''' without touching it.
    ''' </summary>
    Private _m_PivotDate As DateTime = Now

    Public Sub New()

        ' This call is required by the designer.
        Me.InitializeComponent()
        Me.Label1.LabelControl.Content = Title

    End Sub

    Private Shared Sub _TitleChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' WPF raises this callback only for instances of the owner type, and the class is
        ' NotInheritable, so the cast holds.
        DirectCast(d, SentimentCategoryItem).TitleChanged(d, e)
    End Sub

    <Bindable(True)>
    Public Property Title As String
        Get
            Return GetValue(TitleProperty)
        End Get
        Set(value As String)
            SetValue(TitleProperty, value)
        End Set
    End Property

    Friend Sub TitleChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Me.Label1.LabelControl.Content = e.NewValue
    End Sub

    <Bindable(True)>
    Public Property PivotDate As Date
        Get
            Return GetValue(PivotDateProperty)
        End Get
        Set(value As Date)
            _m_PivotDate = value
            ' SetValue triggers _PivotDateChanged only when the new value differs from the current
            ' one.
            SetValue(PivotDateProperty, value)
        End Set
    End Property

    Friend Sub PivotDateChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    Private Shared Sub _PivotDateChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        DirectCast(d, SentimentCategoryItem).PivotDateChanged(d, e)
    End Sub

End Class
