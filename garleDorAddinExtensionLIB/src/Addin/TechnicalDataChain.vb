Namespace Addin

    ''' <summary>
    ''' One line of a technical: its title, its values in time order and the pen it is drawn with.
    ''' </summary>
    <Serializable()> Public Class TechnicalDataChain

        <NonSerialized()> Private _Pen As Object ' Object: the class also loads where WPF is missing (the tests under Mono)

        Public Sub New()
        End Sub

        Public Sub New(Title As String)
            Me.Title = Title
        End Sub

        Public Property Title As String
        Public Property Data As New List(Of TechnicalOutputItem)
        ''' <summary>True keeps the line out of the chart (it still serves conditions).</summary>
        Public Property DoNotDisplayOnChart As Boolean

        Public Property Pen As System.Windows.Media.Pen
            Get
                Return _Pen
            End Get
            Set(value As System.Windows.Media.Pen)
                _Pen = value
            End Set
        End Property

        ''' <summary>
        ''' Loads the values a TA function computed: Length values of Values, the first of which belongs
        ''' to the candle at index BeginIndex of h (the candles before it have no value).
        ''' </summary>
        Public Sub LoadData(h As Data.HistoricalDataPointChain, BeginIndex As Integer, Length As Integer, Values As Double())
            If h Is Nothing OrElse Values Is Nothing Then Return
            Dim n As Integer = Math.Min(Math.Min(Length, Values.Length), h.Data.Count - BeginIndex)
            For i As Integer = 0 To n - 1
                Data.Add(New TechnicalOutputItem(Values(i), h.Data(BeginIndex + i).Date))
            Next
        End Sub

        ''' <summary>The same as LoadData for integer results (pattern and count functions).</summary>
        Public Sub LoadData(h As Data.HistoricalDataPointChain, BeginIndex As Integer, Length As Integer, Values As Integer())
            If Values Is Nothing Then Return
            LoadData(h, BeginIndex, Length, Values.Select(Function(v) CDbl(v)).ToArray)
        End Sub

    End Class

End Namespace
