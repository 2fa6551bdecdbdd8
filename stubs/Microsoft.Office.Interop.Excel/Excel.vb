' Stand-in for the Excel interop types the add-ins call (Microsoft.Office.Interop.Excel), written for
' this project: Excel is a host program that is not rebuilt, and there is no COM here. Workbooks live
' in memory: Open checks that the file exists and gives a workbook named after it with one empty
' sheet; cells keep what is written to them until the workbook is dropped. Nothing is read from or
' written to the file.
Namespace Microsoft.Office.Interop.Excel

    Public Enum XlPlatform
        xlWindows = 2
    End Enum

    Public Class Application
        Public Property Visible As Boolean
        Public ReadOnly Property Workbooks As New Workbooks
    End Class

    Public Class Workbooks
        Inherits List(Of Workbook)

        ''' <summary>Opens the file as an in-memory workbook; the other arguments are Excel's options and change nothing here.</summary>
        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing,
                             Optional Format As Object = Nothing, Optional Password As Object = Nothing, Optional WriteResPassword As Object = Nothing,
                             Optional IgnoreReadOnlyRecommended As Object = Nothing, Optional Origin As Object = Nothing, Optional Delimiter As Object = Nothing,
                             Optional Editable As Object = Nothing, Optional Notify As Object = Nothing, Optional Converter As Object = Nothing,
                             Optional AddToMru As Object = Nothing, Optional Local As Object = Nothing, Optional CorruptLoad As Object = Nothing) As Workbook
            If Not IO.File.Exists(Filename) Then Throw New IO.FileNotFoundException("The workbook file was not found.", Filename)
            Dim book As New Workbook With {.Title = IO.Path.GetFileNameWithoutExtension(Filename)}
            book.Sheets.Add(New Worksheet With {.Name = "Sheet1"})
            Add(book)
            Return book
        End Function
    End Class

    Public Class Workbook
        Public Property Title As String
        Public ReadOnly Property Sheets As New List(Of Worksheet)
    End Class

    Public Class Worksheet
        Public Property Name As String
        Public ReadOnly Property Cells As New Range
    End Class

    ''' <summary>The cells of a sheet; Item(row, column) is the one cell there, and Value reads or writes it.</summary>
    Public Class Range
        Private ReadOnly _Values As Dictionary(Of Tuple(Of Integer, Integer), Object)
        Private ReadOnly _Address As Tuple(Of Integer, Integer)

        Public Sub New()
            _Values = New Dictionary(Of Tuple(Of Integer, Integer), Object)
        End Sub

        Private Sub New(values As Dictionary(Of Tuple(Of Integer, Integer), Object), address As Tuple(Of Integer, Integer))
            _Values = values
            _Address = address
        End Sub

        Default Public ReadOnly Property Item(RowIndex As Object, ColumnIndex As Object) As Object
            Get
                Return New Range(_Values, Tuple.Create(CInt(RowIndex), CInt(ColumnIndex)))
            End Get
        End Property

        ''' <summary>An empty cell reads as Nothing.</summary>
        Public Property Value(Optional RangeValueDataType As Object = Nothing) As Object
            Get
                Dim v As Object = Nothing
                If _Address IsNot Nothing Then _Values.TryGetValue(_Address, v)
                Return v
            End Get
            Set(v As Object)
                If _Address Is Nothing Then Throw New InvalidOperationException("Value is read and written on one cell.")
                _Values(_Address) = v
            End Set
        End Property
    End Class

End Namespace
