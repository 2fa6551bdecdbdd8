' Stand-in for DynamicDataDisplay's EnumerableDataSource (not served): turns each item into a
' point through its X and Y mappings (the item's index and 0 when a mapping is not set), and into
' marker property values through the added mappings.
Namespace DataSources
    Public Class EnumerableDataSource(Of T)
        Implements IPointDataSource

        Private ReadOnly _data As IEnumerable(Of T)
        Private _items As New List(Of T)
        Private _xMapping As Func(Of T, Double)
        Private _yMapping As Func(Of T, Double)
        Private ReadOnly _mappings As New List(Of KeyValuePair(Of DependencyProperty, Func(Of T, Object)))

        Public Sub New(data As IEnumerable(Of T))
            If data Is Nothing Then Throw New ArgumentNullException(NameOf(data))
            _data = data
        End Sub

        Public Sub SetXMapping(mapping As Func(Of T, Double))
            _xMapping = mapping
        End Sub

        Public Sub SetYMapping(mapping As Func(Of T, Double))
            _yMapping = mapping
        End Sub

        Public Sub AddMapping([property] As DependencyProperty, mapping As Func(Of T, Object))
            _mappings.Add(New KeyValuePair(Of DependencyProperty, Func(Of T, Object))([property], mapping))
        End Sub

        Public Function GetPoints() As IList(Of Point) Implements IPointDataSource.GetPoints
            _items = _data.ToList()
            Return _items.Select(Function(item, i) New Point(If(_xMapping Is Nothing, i, _xMapping(item)), If(_yMapping Is Nothing, 0, _yMapping(item)))).ToList()
        End Function

        Public Sub ApplyMappings(target As DependencyObject, index As Integer) Implements IPointDataSource.ApplyMappings
            For Each mapping In _mappings
                target.SetValue(mapping.Key, mapping.Value(_items(index)))
            Next
        End Sub
    End Class
End Namespace
