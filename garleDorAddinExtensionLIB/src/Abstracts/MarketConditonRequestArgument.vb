Namespace Abstracts

    ''' <summary>
    ''' What a condition evaluation runs on: the conditions (Items), the quote, the data route, the
    ''' order they belong to and the strategy (ItemGUID) that asked, with values that override the
    ''' inputs' own.
    ''' </summary>
    Public Class MarketConditonRequestArgument
        Inherits BaseAbstract

        Public Property Items As New List(Of MarketCondition)
        Public Property Quote As Quote
        Public Property ContextRoute As Addin.AddInDataApplication.EnumDataSourceRoute
        Public Property Order As Order
        Public Property ValueOverrides As Object

        Public Sub New()
        End Sub

        Public Sub New(Order As Order)
            Me.Order = Order
            If Order IsNot Nothing Then
                Quote = Order.Quote
                ContextRoute = Order.DataSourceRoute
            End If
        End Sub

        Public Sub New(Items As IEnumerable(Of MarketCondition), Quote As Quote, ContextRoute As Addin.AddInDataApplication.EnumDataSourceRoute, Order As Order, StrategyGUID As String, Optional ValueOverrides As Object = Nothing)
            If Items IsNot Nothing Then Me.Items.AddRange(Items)
            Me.Quote = Quote
            Me.ContextRoute = ContextRoute
            Me.Order = Order
            ItemGUID = StrategyGUID
            Me.ValueOverrides = ValueOverrides
        End Sub

    End Class

End Namespace
