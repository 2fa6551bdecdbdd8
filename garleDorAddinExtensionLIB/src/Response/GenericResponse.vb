Namespace Response

    ''' <summary>The outcome of a call: its data and the problems it ran into.</summary>
    <Serializable()> Public Class GenericResponse(Of T)
        Inherits BasicResponse

        Public Property Data As T

        Public Sub New()
        End Sub

        ''' <summary>Takes in the result of one more call: its problems, and its data as this response's data.</summary>
        Public Sub AddResult(e As GenericResponse(Of T))
            If e Is Nothing Then Exit Sub
            Errors.Add(e.Errors)
            Data = e.Data
        End Sub

        Public Sub New(Data As T)
            Me.Data = Data
        End Sub

        Public Sub New(Data As T, Errors As Abstracts.Errors)
            MyBase.New(Errors)
            Me.Data = Data
        End Sub

    End Class

End Namespace
