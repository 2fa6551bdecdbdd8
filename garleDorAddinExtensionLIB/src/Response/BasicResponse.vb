Namespace Response

    ''' <summary>The outcome of a call that returns no data: the problems it ran into.</summary>
    <Serializable()> Public Class BasicResponse

        ''' <summary>
        ''' Each response starts with an empty collection, so the constructors and AddError
        ''' overloads add to it directly; the setter can still replace it with Nothing, which
        ''' HasErrors allows for.
        ''' </summary>
        Public Property Errors As New Abstracts.Errors

        Public Sub New()
        End Sub

        Public Sub New(Errors As Abstracts.Errors)
            ' A null collection gives a response with no errors instead of throwing, so callers
            ' can pass another call's Errors unchecked.
            If Errors IsNot Nothing Then Me.Errors.Add(Errors)
        End Sub

        ''' <summary>The problems of several calls in one response.</summary>
        Public Sub New(Errors As IEnumerable(Of Abstracts.Errors))
            If Errors Is Nothing Then Exit Sub
            ' A null sequence ends at the early exit above, and null items inside it are skipped
            ' one by one.
            For Each e In Errors.Where(Function(x) x IsNot Nothing)
                Me.Errors.Add(e)
            Next
        End Sub

        Public Sub New(Problem As String)
            AddError(Problem)
        End Sub

        Public Sub New(ex As Exception)
            AddError(ex)
        End Sub

        Public ReadOnly Property HasErrors As Boolean
            Get
                Return Errors IsNot Nothing AndAlso Errors.HasErrors
            End Get
        End Property

        Public Sub AddError(Problem As String)
            Errors.Add(Problem)
        End Sub

        Public Sub AddError(ex As Exception)
            Errors.Add(ex)
        End Sub

        Public Sub AddError(e As IEnumerable(Of Abstracts.ErrorsItems))
            Errors.Add(e)
        End Sub

    End Class

End Namespace
