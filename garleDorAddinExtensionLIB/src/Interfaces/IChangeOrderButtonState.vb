Namespace Interfaces

    ''' <summary>
    ''' A form that enables or shows the place-order button of its host.
    ''' </summary>
    Public Interface IChangeOrderButtonState

        Event OnPlaceOrderEnable(bEnable As Boolean)
        Event OnPlaceOrderVisibilty(Visibility As Windows.Visibility, Hittestable As Boolean)
    End Interface

End Namespace
