' Edits a WPF Pen through a colour picker and a thickness list built from fixed strings. Setting
' the Pen dependency property updates the pickers through UpdateFromPen. Picker changes build a
' new Pen through DispatchPen. Every Pen assignment raises PenChanged. A flag around the
' constructor's ItemsSource assignment keeps that selection change from creating a Pen.
Imports System.ComponentModel
Partial Public NotInheritable Class PenLineControl

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Without the flag, any SelectionChanged raised by assigning ItemsSource would reach
        ' DispatchPen and create a Pen during construction.
        _dispatchItemsSourceChanged = True
        SetThicknessPickerItemSource()
        _dispatchItemsSourceChanged = False
    End Sub
    ''' <summary>
    ''' The value is the number shown by the selected item, so item "15" gives 15. With no
    ''' selection it gives the Pen's own thickness, or 0 without a Pen.
    ''' </summary>
    Public Property PenThickness As Integer
        Get
            If PenThicknessPicker.SelectedItem Is Nothing Then Return If(Me.Pen Is Nothing, 0, CInt(Me.Pen.Thickness))
            Return CInt(PenThicknessPicker.SelectedItem)
        End Get
        Set(value As Integer)
            ' A value not in the list, such as 12, gives index -1 and clears the selection. The
            ' getter then falls back to the Pen's own thickness.
            Dim idx As Integer = Array.IndexOf(CType(PenThicknessPicker.ItemsSource, String()), value.ToString())
            If PenThicknessPicker.SelectedIndex = idx Then Return
            PenThicknessPicker.SelectedIndex = idx
        End Set
    End Property
    Public Property Color As Color
        Get
            Return ColorPicker1.SelectedColor
        End Get
        Set(value As Color)
            ColorPicker1.SelectedColor = value
        End Set
    End Property
    ''' <summary>
    ''' A Nothing Pen leaves the pickers as they are. A brush that is not a SolidColorBrush makes
    ''' the cast throw, which is swallowed with no picker change.
    ''' </summary>
    Private Sub UpdateFromPen(e As DependencyPropertyChangedEventArgs)
        Try
            If e.NewValue IsNot Nothing Then
                Dim sb As SolidColorBrush = CType(CType(e.NewValue, Pen).Brush, SolidColorBrush)

                If Not (sb.Color = CType(ColorPicker1.SelectedColor, Media.Color)) Then

                    ColorPicker1.SelectedColor = sb.Color

                End If
                ' CType rounds Double to Integer, with halves going to the even number, so a
                ' thickness of 2.5 selects "2".
                PenThickness = CType(CType(e.NewValue, Pen).Thickness, Integer)
            End If
        Catch
        End Try

    End Sub
    Private Sub ColorPicker1_SelectedColorChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Media.Color)) Handles ColorPicker1.SelectedColorChanged
        DispatchPen()
    End Sub

#Region "CustomEvents"
    Public Delegate Sub PenChangedEventHandler(c As PenLineControl, propertyChangedEventArgs As PropertyChangedEventArgs)
    Public Event PenChanged As PenChangedEventHandler
#End Region
#Region "DependencyProperty"
    ''' <summary>
    ''' Pickers are synced first, then PenChanged is raised. This happens on every assignment,
    ''' including Nothing.
    ''' </summary>
    Private Shared Sub OnPenPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim ctl As PenLineControl = TryCast(d, PenLineControl)
        If (ctl IsNot Nothing) Then
            ctl.UpdateFromPen(e)
            ctl.RaisePenChanged()
        End If
    End Sub
    Public Shared ReadOnly PenProperty As DependencyProperty = DependencyProperty.RegisterAttached("Pen", GetType(Pen), GetType(PenLineControl), New PropertyMetadata(AddressOf OnPenPropertyChanged))
    Public Property Pen As Pen
        Get
            Return CType(GetValue(PenProperty), Pen)
        End Get
        Set(ByVal value As Pen)
            SetValue(PenProperty, value)
        End Set
    End Property
    Private Sub RaisePenChanged()
        RaiseEvent PenChanged(Me, New PropertyChangedEventArgs("Pen"))
    End Sub
#End Region

    ''' <summary>
    ''' A new Pen is built only when none is set or colour or thickness differ. That stops the cycle Pen change,
    ''' picker update, DispatchPen, Pen change once the values match.
    ''' </summary>
    Private Sub DispatchPen()
        ' With no Pen, one is always created from the current picker values. With no thickness
        ' selected it gets thickness 0, since PenThickness returns 0 when there is no Pen.
        If Me.Pen Is Nothing Then
            Me.Pen = New Media.Pen(New SolidColorBrush(Me.Color), Me.PenThickness)
            Return
        End If
        Dim sb As SolidColorBrush = CType(Me.Pen.Brush, SolidColorBrush)
        Dim b As Boolean = False
        ' A Pen whose Brush is Nothing counts as a colour difference and is replaced.
        If (sb Is Nothing) Then
            b = True
        Else
            b = Not (Me.Color = CType(sb.Color, Media.Color))
        End If
        If (b = True) OrElse (Me.Pen.Thickness <> CType(Me.PenThickness, Double)) Then
            Me.Pen = New Media.Pen(New SolidColorBrush(Me.Color), Me.PenThickness)
        End If


    End Sub
    Private Sub SetThicknessPickerItemSource()
        ' The choices are strings, and the PenThickness getter converts the selected one with
        ' CInt, for example "15" to 15.
        PenThicknessPicker.ItemsSource = "1,2,3,4,5,6,7,8,9,10,11,15,20".Split(","c)
    End Sub
    Dim _dispatchItemsSourceChanged As Boolean 'to prevent an event loop in selectionchanged
    Private Sub PenThicknessPicker_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles PenThicknessPicker.SelectionChanged
        ' The flag is True only during the constructor's ItemsSource assignment.
        If _dispatchItemsSourceChanged = True Then Return
        DispatchPen()
    End Sub
End Class
