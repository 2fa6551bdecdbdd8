Imports garleDor.Abstracts

Namespace Interfaces

    ''' <summary>
    ''' An order form used inside the back-test window. It lives in the program because its form
    ''' choice is the program's OrderFormSelector.EnumOrderForms.
    ''' </summary>
    Public Interface IBacktestOrderForm
        Property Order As Order
        Property SelectedForm As OrderFormSelector.EnumOrderForms
        Property ShowFormSelectionOptions As Windows.Visibility
        Sub SelectForm()
    End Interface

End Namespace
