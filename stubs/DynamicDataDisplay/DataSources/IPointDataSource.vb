' Part of the DynamicDataDisplay stand-in (not served): what a graph reads from its data source.
Namespace DataSources
    Public Interface IPointDataSource
        ''' <summary>The points in data coordinates, read afresh from the source.</summary>
        Function GetPoints() As IList(Of Point)
        ''' <summary>Sets the mapped properties of target to the values of the point at index.</summary>
        Sub ApplyMappings(target As DependencyObject, index As Integer)
    End Interface
End Namespace
