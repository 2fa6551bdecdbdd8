Namespace Abstracts

    ''' <summary>What the order preview dialog hands back: the order, whether to go on and place it, and what the preview returned.</summary>
    Public Class PreviewOrderArgument

        Public Property OrderInfo As Order
        Public Property Preview As Object
        Public Property [Continue] As Boolean

        Public Sub New(OrderInfo As Order, Preview As Object, [Continue] As Boolean)
            Me.OrderInfo = OrderInfo
            Me.Preview = Preview
            Me.Continue = [Continue]
        End Sub

    End Class

End Namespace
