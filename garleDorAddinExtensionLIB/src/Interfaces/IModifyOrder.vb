Namespace Interfaces

    ''' <summary>
    ''' A form that modifies an order.
    ''' </summary>
    Public Interface IModifyOrder

        Sub ModifyOrder(c As Abstracts.Order)
    End Interface

End Namespace
