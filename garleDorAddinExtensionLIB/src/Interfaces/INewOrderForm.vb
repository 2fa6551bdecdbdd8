Namespace Interfaces

    ''' <summary>
    ''' A form that starts a new order.
    ''' </summary>
    Public Interface INewOrderForm

        Sub NewForm()
    End Interface

End Namespace
