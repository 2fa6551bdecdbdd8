Namespace Abstracts

    ''' <summary>
    ''' The problems an object or a request ran into, in the order they were added.
    ''' </summary>
    <Serializable()> Public Class Errors
        Inherits List(Of ErrorsItems)

        Public Sub New()
        End Sub

        Public Sub New(Problem As String)
            Add(Problem)
        End Sub

        Public ReadOnly Property HasErrors As Boolean
            Get
                Return Count > 0
            End Get
        End Property

        Public Overloads Sub Add(Problem As String)
            MyBase.Add(New ErrorsItems(Problem))
        End Sub

        Public Overloads Sub Add(ex As Exception)
            MyBase.Add(New ErrorsItems(ex))
        End Sub

        ''' <summary>Adds every problem of another list (nothing when it is Nothing).</summary>
        Public Overloads Sub Add(e As IEnumerable(Of ErrorsItems))
            If e Is Nothing OrElse e Is Me Then Exit Sub
            MyBase.AddRange(e.ToList())
        End Sub

        Public Overloads Sub AddRange(e As IEnumerable(Of ErrorsItems))
            Add(e)
        End Sub

        Public Overloads Sub AddRange(e As IEnumerable(Of String))
            If e Is Nothing Then Exit Sub
            For Each s In e
                Add(s)
            Next
        End Sub

        ''' <summary>Sets the category of every problem in the list that has none yet.</summary>
        Public Sub ApplyCategory(Category As String)
            For Each i In Me
                If String.IsNullOrEmpty(i.Category) Then i.Category = Category
            Next
        End Sub

        Public Overrides Function ToString() As String
            Return String.Join(vbCrLf, Me.Select(Function(i) i.ToString()).ToArray())
        End Function

    End Class

End Namespace
