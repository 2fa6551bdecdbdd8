' Wraps an Order with a Title; construction either renews the GUID or copies an existing Order,
' and ToOrder copies the state back into a plain Order.
Imports garleDor
Imports garleDor.Abstracts


Namespace Global.A
Friend Class FD : Inherits Order
    Public Sub New()
        Me.Title = "My New Order"
        Me.RenewGUID()
    End Sub


    Public Sub New(o As Order)
        Me.Title = "My New Order"
        Me.CopyFrom(o)
    End Sub

    Public Property Title As String

    Public Function ToOrder() As Order
        Dim o As Order = New Order()
        o.CopyFrom(Me)
        Return o
    End Function
End Class


End Namespace
