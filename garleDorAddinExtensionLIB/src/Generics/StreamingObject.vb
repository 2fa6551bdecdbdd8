Namespace Generics

    ''' <summary>An item that arrived on a data stream (Source) and when it arrived.</summary>
    <Serializable()> Public Class StreamingObject(Of T)
        Inherits Abstracts.SuperBaseAbstract

        Public Property Source As T
        Public Property Received As DateTime = Now

        Public Sub New()
        End Sub

        Public Sub New(Source As T)
            Me.Source = Source
        End Sub

    End Class

End Namespace
