Namespace Response

    ''' <summary>The outcome of a call: its data and the problems it ran into.</summary>
    <Serializable()> Public Class GenericResponse(Of T)
        Inherits BasicResponse

        Public Property Data As T

        Public Sub New()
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
