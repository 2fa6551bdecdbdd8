Namespace Abstracts

    ''' <summary>Wraps a value of any type so it can be handed on where a model object is expected.</summary>
    <Serializable()> Public Class SerializationAdapter(Of T)
        Inherits BaseAbstract

        Public Property Data As T

        Public Sub New()
        End Sub

        Public Sub New(Data As T)
            Me.Data = Data
        End Sub

    End Class

End Namespace
