Imports garleDor.Abstracts

Namespace Interfaces

    ''' <summary>
    ''' The order form that OrderFormSelector hosts (Order_Price_Tower): what the selector hands on
    ''' to it (order, conditions, layout, new form, optimization controls) and the events it relays.
    ''' </summary>
    Public Interface IBacktestOrderForm
        Inherits ICreateOrders, ICondition, ILayout, INewOrderForm, IFormDataChanged, IQuote
        Property AppendOptimizationControls As Boolean
    End Interface

End Namespace
