' Point marker for a DynamicDataDisplay chart that draws each point as a GSChartOrderIndicator
' configured from the OrderList held in SignalType. CreateMarker builds the indicator with the
' current SignalType, and SetMarkerProperties pushes SignalType into it again. SetPosition places
' it relative to the screen point. Any change to SignalType goes through the static callback, then
' the instance handler, and finally raises SignalTypeChanged.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.ComponentModel
Imports Microsoft.Research.DynamicDataDisplay.PointMarkers
Imports Microsoft.Research.DynamicDataDisplay
Imports garleDor.Abstracts

Public NotInheritable Class ChartOrderMarker
    Inherits ShapeElementPointMarker

    Dim _markerColor As Color

#Region "SignalType DP"

    ''' <summary>
    ''' Registered as attached, so the callback can fire for any DependencyObject;
    ''' OnSignalTypePropertyChanged acts only when the owner is a ChartOrderMarker.
    ''' </summary>
    Public Shared ReadOnly SignalTypeProperty As DependencyProperty =
DependencyProperty.RegisterAttached("SignalType", GetType(OrderList), GetType(ChartOrderMarker),
                                    New PropertyMetadata(AddressOf OnSignalTypePropertyChanged))

    Public Overrides Sub SetMarkerProperties(marker As System.Windows.UIElement)
        ' The cast throws if the marker is not a GSChartOrderIndicator, which is the type
        ' CreateMarker returns.
        Dim myrectmarker As GSChartOrderIndicator = CType(marker, GSChartOrderIndicator)

        myrectmarker.UpdateControls(SignalType)
        myrectmarker = Nothing
    End Sub

    Public Overrides Sub SetPosition(marker As System.Windows.UIElement, screenPoint As System.Windows.Point)
        ' Places the marker's top-left 7 px left of and above the point; a point at (100, 50)
        ' gives Left 93, Top 43.
        Canvas.SetLeft(marker, screenPoint.X - 7)
        Canvas.SetTop(marker, screenPoint.Y - 7)

    End Sub

    Public Overrides Function CreateMarker() As System.Windows.UIElement
        Dim myrectmarker As New GSChartOrderIndicator(SignalType)

        Return myrectmarker
    End Function

#Region "INotifyPropertyChanged members"

    Public Event SignalTypeChanged(ByVal sender As ChartOrderMarker, ByVal propertyChangedEventArgs As PropertyChangedEventArgs)

#End Region

    Private Shared Sub OnSignalTypePropertyChanged(ByVal d As System.Windows.DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim indicator = TryCast(d, ChartOrderMarker)
        ' Owners of other types get Nothing from TryCast and are ignored.
        If indicator IsNot Nothing Then
            indicator.OnSignalTypePropertyChanged(e)
            ' The instance handler runs before listeners of SignalTypeChanged are notified.
            indicator.RaiseSignalTypeChanged()
        End If
    End Sub

    Public Property SignalType() As OrderList
        Get
            Return CType(GetValue(SignalTypeProperty), OrderList)
        End Get
        Set(ByVal value As OrderList)
            SetValue(SignalTypeProperty, value)
        End Set
    End Property

    Private Sub OnSignalTypePropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)

        Try

        Catch ex As Exception

        End Try

    End Sub

    Private Sub RaiseSignalTypeChanged()
        ' The event arguments carry the property name "SignalType".
        RaiseEvent SignalTypeChanged(Me, New PropertyChangedEventArgs("SignalType"))
    End Sub

#End Region

End Class
