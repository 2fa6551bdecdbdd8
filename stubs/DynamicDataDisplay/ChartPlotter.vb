' Stand-in for DynamicDataDisplay's ChartPlotter (not served): a control laying out its graphs over
' one plot area, the vertical axis on its left and the horizontal axis below.
Imports System.Collections.ObjectModel
Imports System.Windows.Markup

<ContentProperty("Children")>
Public Class ChartPlotter
    Inherits ContentControl

    Private ReadOnly _layout As New Grid
    Private ReadOnly _plotArea As New Grid With {.ClipToBounds = True, .Background = Brushes.Transparent}
    Private _mainHorizontalAxis As FrameworkElement
    Private _mainVerticalAxis As FrameworkElement

    Public ReadOnly Property Children As PlotterChildrenCollection
    Public ReadOnly Property Viewport As Viewport2D

    ''' <summary>
    ''' DynamicDataDisplay's ChartPlotter starts with default axes, an axis grid, mouse and keyboard
    ''' navigation and a legend among its Children; this stub starts with none of them.
    ''' </summary>
    Public Sub New()
        _layout.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
        _layout.ColumnDefinitions.Add(New ColumnDefinition)
        _layout.RowDefinitions.Add(New RowDefinition)
        _layout.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        Grid.SetColumn(_plotArea, 1)
        _layout.Children.Add(_plotArea)
        Content = _layout
        Children = New PlotterChildrenCollection(Me)
        Viewport = New Viewport2D(Me)
    End Sub

    Public Property Visible As DataRect
        Get
            Return Viewport.Visible
        End Get
        Set(value As DataRect)
            Viewport.Visible = value
        End Set
    End Property

    Public Sub FitToView()
        Viewport.FitToView()
    End Sub

    Public Property MainHorizontalAxis As FrameworkElement
        Get
            Return _mainHorizontalAxis
        End Get
        Set(value As FrameworkElement)
            PlaceAxis(_mainHorizontalAxis, value, 1, 1)
            _mainHorizontalAxis = value
        End Set
    End Property

    Public Property MainVerticalAxis As FrameworkElement
        Get
            Return _mainVerticalAxis
        End Get
        Set(value As FrameworkElement)
            PlaceAxis(_mainVerticalAxis, value, 0, 0)
            _mainVerticalAxis = value
        End Set
    End Property

    Private Sub PlaceAxis(old As FrameworkElement, axis As FrameworkElement, row As Integer, column As Integer)
        If old IsNot Nothing Then _layout.Children.Remove(old)
        If axis Is Nothing Then Return
        Grid.SetRow(axis, row)
        Grid.SetColumn(axis, column)
        _layout.Children.Add(axis)
    End Sub

    Friend Sub Attach(element As IPlotterElement)
        Dim ui = TryCast(element, UIElement)
        ' Here the plotter puts each UIElement child into the plot area itself; in
        ' DynamicDataDisplay each element adds itself to one of the plotter's panels when
        ' attached.
        If ui IsNot Nothing Then _plotArea.Children.Add(ui)
        element.OnPlotterAttached(Me)
    End Sub

    Friend Sub Detach(element As IPlotterElement)
        element.OnPlotterDetaching(Me)
        Dim ui = TryCast(element, UIElement)
        If ui IsNot Nothing Then _plotArea.Children.Remove(ui)
    End Sub

    Friend Sub RefreshGraphs()
        For Each graph In Children.OfType(Of PlotterElement)()
            graph.Refresh()
        Next
    End Sub
End Class

''' <summary>The graphs of a ChartPlotter; adding or removing one attaches it to or detaches it from the plotter.</summary>
Public Class PlotterChildrenCollection
    Inherits ObservableCollection(Of IPlotterElement)

    Private ReadOnly _plotter As ChartPlotter

    Friend Sub New(plotter As ChartPlotter)
        _plotter = plotter
    End Sub

    Public Sub RemoveAll(type As Type)
        For Each element In Me.Where(Function(e) type.IsInstanceOfType(e)).ToList()
            Remove(element)
        Next
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As IPlotterElement)
        MyBase.InsertItem(index, item)
        _plotter.Attach(item)
    End Sub

    Protected Overrides Sub RemoveItem(index As Integer)
        Dim item = Me(index)
        MyBase.RemoveItem(index)
        _plotter.Detach(item)
    End Sub

    Protected Overrides Sub SetItem(index As Integer, item As IPlotterElement)
        Dim old = Me(index)
        MyBase.SetItem(index, item)
        _plotter.Detach(old)
        _plotter.Attach(item)
    End Sub

    Protected Overrides Sub ClearItems()
        Dim items = ToList()
        MyBase.ClearItems()
        items.ForEach(AddressOf _plotter.Detach)
    End Sub
End Class
