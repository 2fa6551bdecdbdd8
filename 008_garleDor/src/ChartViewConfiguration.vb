' Holds the brushes used for chart candles (green up, red down) and volume bars (black) as
' bindable properties on a serializable BaseAbstract subclass.
Imports System.Xml.Serialization
Imports System.Xml.Linq
Imports System.ComponentModel
Imports garleDor.Abstracts

<Serializable> _
Public NotInheritable Class ChartViewConfiguration
    Inherits BaseAbstract


    <Bindable(True)>
    Public Property CandleUpColor As Windows.Media.SolidColorBrush = New Windows.Media.SolidColorBrush(Windows.Media.Colors.Green)
    <Bindable(True)>
    Public Property CandleDownColor As Windows.Media.SolidColorBrush = New Windows.Media.SolidColorBrush(Windows.Media.Colors.Red)
    <Bindable(True)>
    Public Property VolumeBarColor As Windows.Media.SolidColorBrush = New Windows.Media.SolidColorBrush(Windows.Media.Colors.Black)


    ''' <summary>
    ''' Copying goes through the base class's XML helper, and Save and Load add nothing to the base
    ''' class's behavior.
    ''' </summary>
    Public Overrides Function Copy() As Object
        Return Me.CopyUsingXML
    End Function

    Public Overrides Function Save() As System.Xml.Linq.XElement
        Dim x As XElement = MyBase.Save
        Return x
    End Function

    Public Overrides Sub Load(e As XElement)
        MyBase.Load(e)
    End Sub


End Class
