Namespace Data.Collections

    ''' <summary>A value together with the key of the owner that stored it.</summary>
    <Serializable()> Public Class OwnershipCrendential(Of T)

        Public Property Owner As String
        Public Property Value As T

        Public Sub New()
        End Sub

        Public Sub New(Owner As String, Value As T)
            Me.Owner = Owner
            Me.Value = Value
        End Sub

    End Class

End Namespace
