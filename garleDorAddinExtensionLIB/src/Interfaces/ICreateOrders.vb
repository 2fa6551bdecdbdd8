Namespace Interfaces

    ''' <summary>
    ''' A form that creates an order.
    ''' </summary>
    Public Interface ICreateOrders
        Property Order As Abstracts.Order
    End Interface

End Namespace
