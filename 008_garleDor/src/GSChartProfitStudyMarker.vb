' Supplies chart point markers that show a profit study: each marker creates a profit study
' indicator and refreshes it from the ProfitStudyItem held in its SignalType dependency property.
' SignalType and ExitOrderX are registered as attached dependency properties. When either changes
' on a marker instance, its callback raises the matching event carrying the property's name.
' Indicators are placed with their top-left corner at the marker's screen point.
Imports System.Windows.Controls
Imports Microsoft.Research.DynamicDataDisplay.PointMarkers
Imports System.Windows


Public NotInheritable Class GSChartProfitStudyMarker
    Inherits ShapeElementPointMarker

    Public Overrides Sub SetMarkerProperties(ByVal marker As UIElement)
        ' DirectCast throws for any other element type, so only elements built by CreateMarker can
        ' be passed here.
        Dim r As GSChartProfitStudyIndicator = DirectCast(marker, GSChartProfitStudyIndicator)
        r.UpdateControls(Me.SignalType)
    End Sub

    Public Overrides Sub SetPosition(ByVal marker As UIElement, ByVal screenPoint As Point)
        Canvas.SetLeft(marker, screenPoint.X)
        Canvas.SetTop(marker, screenPoint.Y)
    End Sub

    Public Overrides Function CreateMarker() As UIElement
        Return New GSChartProfitStudyIndicator(Me.SignalType)
    End Function

    Public Event SignalTypeChanged(c As GSChartProfitStudyMarker, propertyChangedEventArgs As ComponentModel.PropertyChangedEventArgs)

    ''' <summary>
    ''' With no default in the metadata, SignalType reads Nothing until set. UpdateControls then
    ''' fails inside its Try on the first field access and changes nothing.
    ''' </summary>
    Public Shared ReadOnly SignalTypeProperty As DependencyProperty = DependencyProperty.RegisterAttached("SignalType", GetType(ProfitStudyItem), GetType(GSChartProfitStudyMarker), New PropertyMetadata(New PropertyChangedCallback(AddressOf OnSignalTypePropertyChanged)))
    Private Shared Sub OnSignalTypePropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' TryCast skips objects that are not markers, so setting the attached property elsewhere
        ' raises no event.
        Dim c As GSChartProfitStudyMarker = TryCast(d, GSChartProfitStudyMarker)
        If c IsNot Nothing Then
            c.OnPropertyChanged(e)
            c.OnSignalTypeChanged()
        End If
    End Sub

    Public Property SignalType() As ProfitStudyItem
        Get
            Return CType(GetValue(SignalTypeProperty), ProfitStudyItem)
        End Get
        Set(ByVal value As ProfitStudyItem)
            SetValue(SignalTypeProperty, value)
        End Set
    End Property

    Public Event ExitOrderXChanged(c As GSChartProfitStudyMarker, propertyChangedEventArgs As ComponentModel.PropertyChangedEventArgs)

    ''' <summary>
    ''' Defaults to 0.0. WPF runs the callback only when a set actually changes the value, so
    ''' assigning the same number raises no event.
    ''' </summary>
    Public Shared ReadOnly ExitOrderXProperty As DependencyProperty = DependencyProperty.RegisterAttached("ExitOrderX", GetType(Double), GetType(GSChartProfitStudyMarker), New PropertyMetadata(New PropertyChangedCallback(AddressOf OnExitOrderXPropertyChanged)))
    Private Shared Sub OnExitOrderXPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim c As GSChartProfitStudyMarker = TryCast(d, GSChartProfitStudyMarker)
        If c IsNot Nothing Then
            c.OnPropertyChanged(e)
            c.OnExitOrderXChanged()
        End If
    End Sub

    Private Sub OnExitOrderXChanged()
        RaiseEvent ExitOrderXChanged(Me, New ComponentModel.PropertyChangedEventArgs("ExitOrderX"))
    End Sub
    Public Property ExitOrderX() As Double
        Get
            ' DirectCast unboxes the stored Double. This cannot fail because the property is
            ' registered with that type.
            Return DirectCast(GetValue(ExitOrderXProperty), Double)
        End Get
        Set(ByVal value As Double)
            SetValue(ExitOrderXProperty, value)
        End Set
    End Property

    Private Sub OnPropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception

        End Try

    End Sub

    Private Sub OnSignalTypeChanged()
        RaiseEvent SignalTypeChanged(Me, New ComponentModel.PropertyChangedEventArgs("SignalType"))
    End Sub
End Class
