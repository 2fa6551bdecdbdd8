Namespace Abstracts

    ''' <summary>
    ''' One problem in an Errors list: its text, an optional category, the exception it came from
    ''' (if any) and when it was recorded.
    ''' </summary>
    <Serializable()> Public Class ErrorsItems

        Public Property Problem As String
        Public Property Category As String
        Public Property Created As DateTime = Now
        <NonSerialized()> Private _Exception As Exception

        Public ReadOnly Property Exception As Exception
            Get
                Return _Exception
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Sub New(Problem As String)
            Me.Problem = Problem
        End Sub

        Public Sub New(ex As Exception)
            _Exception = ex
            If ex IsNot Nothing Then Problem = ex.Message
        End Sub

        ''' <summary>A copy of another item (same text, category, time and exception).</summary>
        Public Sub New(e As ErrorsItems)
            If e Is Nothing Then Exit Sub
            Problem = e.Problem
            Category = e.Category
            Created = e.Created
            _Exception = e.Exception
        End Sub

        Public Overrides Function ToString() As String
            If String.IsNullOrEmpty(Category) Then Return Problem
            Return Category & ": " & Problem
        End Function

    End Class

End Namespace
