Namespace Abstracts

    ''' <summary>An order kept for later placement; its title is the name it is found by (the order's Message).</summary>
    <Serializable()> Public Class PreparedOrder
        Inherits Order

        Public Sub New()
        End Sub

        Public Sub New(o As Order)
            If o Is Nothing Then Exit Sub
            CopyFrom(o)
            Quote = o.Quote
        End Sub

        Public Shadows Property Title As String
            Get
                Return Message
            End Get
            Set(value As String)
                Message = value
            End Set
        End Property

    End Class

End Namespace
