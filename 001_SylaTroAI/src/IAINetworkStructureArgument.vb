Public Class IAINetworkStructureArgument
    Public Enum EnumNetworkType
        Basic
    End Enum

    Sub New()

    End Sub

    ''' <summary>
    ''' The HiddenLayers argument is stored in HiddenLayerSize, so the HiddenLayers property below
    ''' keeps its default of 1.
    ''' </summary>
    Sub New(InputLayers As Integer, HiddenLayers As Integer, OutputLayers As Integer)

        InputLayerSize = InputLayers
        HiddenLayerSize = HiddenLayers
        OutputLayerSize = OutputLayers

    End Sub

    Public Property NetworkType As EnumNetworkType = EnumNetworkType.Basic
    Public Property InputLayerSize As Integer = 6
    Public Property HiddenLayerSize As Integer = 6
    Public Property OutputLayerSize As Integer = 1
    Public Property HiddenLayers As Integer = 1

    Private _sigmoidAlphaValue As Double = 2

    '''<summary>
    ''' sets/gets sigmoid curve alpha: lower alpha means curve less effective at 1,0 boundaries and present as more linear
    ''' Range 0.001 to 50.0
    ''' </summary>
    Public Property sigmoidAlphaValue As Double
        Get
            Return _sigmoidAlphaValue
        End Get
        Set(value As Double)

            ' The value is clamped into the range 0.001 to 50.0: setting 100 stores 50, and
            ' setting 0 or -5 stores 0.001.
            _sigmoidAlphaValue = Math.Max(0.001, Math.Min(50.0, value))

        End Set


    End Property


End Class

'1/1/2019
Public Class IAIDataInputOutputBaseClass
    ''' <summary>
    ''' Both lists start empty, so the Add methods can append at once without a null check.
    ''' </summary>
    Public Sub New()
        InputRows = New List(Of System.Collections.Generic.List(Of Double))
        OutputRows = New List(Of System.Collections.Generic.List(Of Double))
    End Sub
    Public Property InputRows As List(Of System.Collections.Generic.List(Of [Double]))
    Public Property OutputRows As List(Of System.Collections.Generic.List(Of [Double]))

    Public Sub AddOutputRow(Row As List(Of [Double]))
        OutputRows.Add(Row)
    End Sub

    Public Sub AddInputRow(Row As List(Of [Double]))
        InputRows.Add(Row)
    End Sub

    Function ToOutputRowsArrays() As Double()()
        Return ToArrays(OutputRows)
    End Function

    Function ToInputRowsArrays() As Double()()
        Return ToArrays(InputRows)
    End Function
    ''' <summary>
    ''' Only the dictionary's values are appended, in its enumeration order; the Date keys are
    ''' dropped.
    ''' </summary>
    Sub AddOutputRange(e As Dictionary(Of Date, List(Of Double)))
        For Each item In e
            OutputRows.Add(item.Value)
        Next
    End Sub

    Sub AddInputRange(e As Dictionary(Of Date, List(Of Double)))
        For Each item In e
            InputRows.Add(item.Value)
        Next
    End Sub

    Function ToArrays(e As List(Of List(Of [Double]))) As Double()()
        Dim OutArray(e.Count - 1)() As Double
        ' Every row's width is taken from the first row. A longer row loses its extra values, and
        ' a shorter row throws on e(I)(J). An empty list throws here.
        Dim Width As Integer = e(0).Count

        For I As Integer = 0 To e.Count - 1
            ReDim OutArray(I)(Width - 1)
            For J As Integer = 0 To Width - 1
                ' Values are copied into new arrays, so later edits to the row lists do not reach
                ' the returned arrays.
                OutArray(I)(J) = e(I)(J)

            Next

        Next

        Return OutArray

    End Function
    '3/10/2019
    Function GetInputRowWidth() As Integer
        ' Row 0 is read directly, so this throws until at least one row has been added.
        Return InputRows(0).Count
    End Function
    Function GetOutRowWidth() As Integer
        Return OutputRows(0).Count
    End Function


End Class
