Namespace Abstracts

    ''' <summary>
    ''' What a condition evaluation runs on: the conditions (Items), the quote, the data route, the
    ''' order they belong to and the strategy (ItemGUID) that asked, with values that override the
    ''' inputs' own.
    ''' </summary>
    Public Class MarketConditonRequestArgument
        Inherits BaseAbstract

        Public Property Items As IList(Of MarketCondition) = New ObjectModel.ObservableCollection(Of MarketCondition)
        Public Property Quote As Quote
        Public Property ContextRoute As Addin.AddInDataApplication.EnumDataSourceRoute
        Public Property Order As Order
        Public Property ValueOverrides As Object
        ''' <summary>Whether the order (or idea) is being entered: global conditions check on entry or on exit.</summary>
        Public Property IsEntering As Boolean
        Public Property RobotGUID As String
        Public Property IsRobot As Boolean
        ''' <summary>The evaluation serves a property extension (the trade manager), not a trade decision.</summary>
        Public Property OutputForPropertyExtensionsUse As Boolean
        ''' <summary>How the property extension validates (handed on to the input).</summary>
        Public Property PropertyExtension_Validation_Behavior As Addin.PropertyExtensionInput.EnumPropertyExtensionInputBehavior
        ''' <summary>The children's results a data-mining strategy runs on (its DataSource).</summary>
        Public Property ChildData As List(Of Addin.DataMiningSource)
        ''' <summary>Only the add-in's data output is wanted (the first pass of a data-mining strategy).</summary>
        Public Property RequiresDataOutputOnly As Boolean
        ''' <summary>The add-in's output is to be kept in the status's DataResult.</summary>
        Public Property AttachDataResult As Boolean

        ''' <summary>The order the conditions belong to, as the input sees it.</summary>
        Public Function GetAssociatedOrderInfo() As OrderProxy
            Return New OrderProxy(Order)
        End Function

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
            If Items IsNot Nothing Then Me.Items = New ObjectModel.ObservableCollection(Of MarketCondition)(Items)
            Me.Quote = Quote
            Me.ContextRoute = ContextRoute
            Me.Order = Order
            ItemGUID = StrategyGUID
            Me.ValueOverrides = ValueOverrides
        End Sub

    End Class

End Namespace
