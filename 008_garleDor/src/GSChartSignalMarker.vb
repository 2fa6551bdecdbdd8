' Places a GSChartBuySellIndicator at each signal point on a DynamicDataDisplay chart, coloured by
' the colour given to the constructor. CreateMarker builds the indicator, SetMarkerProperties
' passes it the current SignalType and colour, and SetPosition centres it horizontally and moves
' it below the point for buys or above it for sells. SignalType is stored in an attached
' dependency property. The static change callback sends each change to the instance, which raises
' SignalTypeChanged.
Imports System.Windows
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Microsoft.Research.DynamicDataDisplay
Imports Microsoft.Research.DynamicDataDisplay.PointMarkers
Imports garleDor.Addin

Public NotInheritable Class GSChartSignalMarker
    Inherits ShapeElementPointMarker


    ''' <summary>
    ''' The property is registered as attached but is read and written through SignalType on this
    ''' marker; every change goes to OnSignalTypePropertyChanged.
    ''' </summary>
    Public Shared ReadOnly SignalTypeProperty As DependencyProperty = DependencyProperty.RegisterAttached("SignalType", GetType(SignalOutputItem.EnumSignalType), GetType(GSChartSignalMarker), New PropertyMetadata(AddressOf OnSignalTypePropertyChanged))
    ''' <summary>
    ''' Fixed for each marker by the constructor and used both when creating indicators and when
    ''' updating them.
    ''' </summary>
    Private mSignalColor As Color

    Public Sub New(signalColor As Color)
        Me.mSignalColor = signalColor

    End Sub

    Public Overrides Sub SetMarkerProperties(ByVal marker As UIElement)
        ' The DirectCast requires the markers passed in to be GSChartBuySellIndicator, as
        ' CreateMarker builds them; any other UIElement throws InvalidCastException.
        DirectCast(marker, GSChartBuySellIndicator).UpdateControls(Me.SignalType, mSignalColor)
    End Sub

    Public Overrides Sub SetPosition(ByVal marker As UIElement, ByVal screenPoint As Point)
        ' Subtracting half of ActualWidth centres the indicator on x; before the indicator has
        ' been laid out ActualWidth is 0, so its left edge sits exactly at x.
        Canvas.SetLeft(marker, screenPoint.X - DirectCast(marker, GSChartBuySellIndicator).ActualWidth / 2)


        ' Buy puts the top 20 pixels below the point and Sell 80 pixels above it (a point at y 200
        ' gives 220 or 120); any other type leaves Canvas.Top unchanged.
        Select Case Me.SignalType
            Case SignalOutputItem.EnumSignalType.Buy
                Canvas.SetTop(marker, screenPoint.Y + 20)
            Case SignalOutputItem.EnumSignalType.Sell
                Canvas.SetTop(marker, screenPoint.Y - 80)
        End Select
    End Sub

    Public Overrides Function CreateMarker() As UIElement
        Dim indicator As New GSChartBuySellIndicator(Me.mSignalColor)
        Return indicator
    End Function

    Public Delegate Sub SignalTypeChangedEventHandler(ByVal c As GSChartSignalMarker, ByVal propertyChangedEventArgs As PropertyChangedEventArgs)
    Public Event SignalTypeChanged As SignalTypeChangedEventHandler
    Private Shared Sub OnSignalTypePropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        ' Because the property is attached, d can be any DependencyObject, but only
        ' GSChartSignalMarker instances are handled.
        Dim marker = TryCast(d, GSChartSignalMarker)
        If marker IsNot Nothing Then
            marker.OnSignalTypePropertyChanged(e)
            marker.OnSignalTypePropertyChanged()
        End If
    End Sub

    Public Property SignalType As SignalOutputItem.EnumSignalType
        Get
            Return DirectCast(Me.GetValue(SignalTypeProperty), SignalOutputItem.EnumSignalType)
        End Get
        Set(ByVal value As SignalOutputItem.EnumSignalType)
            Me.SetValue(SignalTypeProperty, value)
        End Set
    End Property

    Private Sub OnSignalTypePropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception

        End Try


    End Sub

    Private Sub OnSignalTypePropertyChanged()
        ' Raised after every SignalType change, naming the property "SignalType".
        RaiseEvent SignalTypeChanged(Me, New PropertyChangedEventArgs("SignalType"))
    End Sub

End Class
