Imports garleDor.Abstracts
Imports garleDor.Response
Imports garleDor.Data.DataContainers

Namespace Interfaces

    ''' <summary>
    ''' The order services the running program offers add-ins; 008's OrderApplication implements it.
    ''' It lives in the program because SavePracticeList names the program's DataPoolManager; the
    ''' add-in side (garleDor.Addin.AddInOrderApplication) reaches these members by name.
    ''' </summary>
    Public Interface IAddInOrderApplicationInterface

        ''' <summary>
        ''' IgnoreOrderPlacementRequest can be read and set by a caller. CanProcessOrders can only
        ''' be read.
        ''' </summary>
        Property IgnoreOrderPlacementRequest As Boolean
        ReadOnly Property CanProcessOrders As Boolean

        Function GetDistinctOrderImbalance(Entering As List(Of OrderList), Exiting As List(Of OrderList)) As List(Of OrderList)
        Sub NotifyOptionConfigurationSaved(t As OptionConfiguration)
        ''' <summary>
        ''' The lookups from here to GetAssociatedRootOrder all start from an OrderProxy and return
        ''' an Order. GetRootOrderPerAssociatedOrder instead starts from an Order that is already
        ''' resolved.
        ''' </summary>
        Function GetOrderFromOrderHistory(e As OrderProxy) As Order
        Function GetAssociatedRelativeOrder(e As OrderProxy) As Order
        Function GetAssociatedParentOrder(e As OrderProxy) As Order
        Function GetAssociatedRootOrder(e As OrderProxy) As Order
        Function GetRootOrderPerAssociatedOrder(e As Order) As Order
        ''' <summary>
        ''' Answers a Security.PermissionRequest with the Granted decision and returns nothing.
        ''' </summary>
        Sub GrantDeny(d As Security.PermissionRequest, Granted As Boolean)
        ''' <summary>
        ''' The value comes back inside a GenericResponse(Of Decimal), not as a bare Decimal.
        ''' </summary>
        Function GetOrderDataPoint(e As Arguments.OrderDataPointArgument) As GenericResponse(Of Decimal)

        ''' <summary>
        ''' All three placement calls share account, symbol, quantity and action. The limit call
        ''' adds LimitPrice, and the stop-limit call adds LimitPrice and StopPrice. Each returns the
        ''' order inside a GenericResponse.
        ''' </summary>
        Function PlaceMarketOrder(AccountID As String, Symbol As String, qty As Integer, t As OrderBase.enumOrderAction) As GenericResponse(Of Order)
        Function PlaceLimitOrder(AccountID As String, Symbol As String, qty As Integer, LimitPrice As Decimal, t As OrderBase.enumOrderAction) As GenericResponse(Of Order)
        Function PlaceStopLimitOrder(AccountID As String, Symbol As String, qty As Integer, LimitPrice As Decimal, StopPrice As Decimal, t As OrderBase.enumOrderAction) As GenericResponse(Of Order)
        ''' <summary>
        ''' Prepared orders are addressed by name plus an account ID. GetPreparedOrdersNameList
        ''' returns the names for one account.
        ''' </summary>
        Function PlacePreparedOrderByNameIntoAccount(PreparedOrderName As String, TargetAccountID As String) As GenericResponse(Of Order)
        Function PlacePreparedOrderByName(PreparedOrderName As String, AccountID As String) As GenericResponse(Of Order)
        ''' <summary>
        ''' This is the only placement member declared as a Sub: it takes the Order itself and
        ''' returns no response.
        ''' </summary>
        Sub PlacePreparedOrder(o As Order)
        Function PlaceOrderIntoPreparedQueue(o As Order) As GenericResponse(Of Order)
        Function GetPreparedOrdersNameList(AccountID As String) As List(Of String)

        ''' <summary>
        ''' Cancelling and clearing return a BasicResponse, except ClearCanceledOrders, which is a
        ''' Sub.
        ''' </summary>
        Function CancelAllOrders(accountID As String) As BasicResponse
        Function CancelAllOrdersInQueue(accountID As String) As BasicResponse
        ''' <summary>
        ''' The caller passes in the current time along with the age. The operator type and the
        ''' order-time selector choose how that age is compared and which of the order's times it is
        ''' taken from.
        ''' </summary>
        Function CancelByAge(accountID As String, CurerntTime As Date, age As TimeSpan, t As CommonShared.EnumOperatorTypes_One_Operator, OrderTime As CommonShared.EnumOrderTimeSelector) As BasicResponse
        Function CancelByPrice(accountID As String, PriceDiff As Decimal, [From] As CommonShared.EnumQuotePriceType, t As CommonShared.EnumOperatorTypes_One_Operator, OrderPriceType As CommonShared.EnumOrderPriceType) As BasicResponse
        Function CancelOrderInOrderList(o As OrderList) As BasicResponse
        Function CancelOrderInOrderListByOrderID(AccountID As String, OrderID As String) As BasicResponse
        ''' <summary>
        ''' Of the cancel members, only this one and CancelOrdersInOrderListBySymbol take the
        ''' CancelRootOrder option.
        ''' </summary>
        Function CancelOrderInOrderListByOrderIDWithRootOption(AccountID As String, OrderID As String, CancelRootOrder As Boolean) As BasicResponse
        Function CancelOrderInOrderQueue(o As Order) As BasicResponse
        Function CancelOrdersInOrderListBySymbol(AccountID As String, symbol As String, CancelRootOrder As Boolean) As BasicResponse
        Function RemoveCancelledOrders() As BasicResponse
        Sub ClearCanceledOrders(accountID As String)
        Function ClearOrdersListForAllAccounts() As BasicResponse
        Function ClearOrdersListPerAccount(accountID As String) As BasicResponse
        Function ClearPracticeOrders() As BasicResponse
        Function ClearPracticeOrdersNoAlert() As BasicResponse

        ''' <summary>
        ''' This is the only close member that takes a list of positions instead of an account ID,
        ''' and it returns a Boolean rather than a BasicResponse.
        ''' </summary>
        Function CloseAllPositions(p As List(Of AccountPosition)) As Boolean
        Function CloseAllWinners(accountID As String) As BasicResponse
        Function CloseAllLosers(accountID As String) As BasicResponse
        Function CloseAllSharesLong(accountID As String) As BasicResponse
        Function CloseAllSharesShort(accountID As String) As BasicResponse
        Function GetAccountPositionsPerSymbol(accountID As String, symbol As String) As List(Of AccountPosition)
        Function GetAccountPositionsPerAccountID(accountID As String) As List(Of AccountPosition)

        Sub ProcessSpecialTaskPriorToSendingToMarket(o As Order)
        Sub ProcessNonFolderPracticeOrdersInQue(o As Order)
        Sub SaveAllData()
        ''' <summary>
        ''' SavePracticeList and SavePracticeList_ReRoute take the same service subtype. None of the
        ''' save members returns a value.
        ''' </summary>
        Sub SavePracticeList(t As DataPoolManager.EnumServicesSubTypes)
        Sub SavePracticeList_ReRoute(t As DataPoolManager.EnumServicesSubTypes)
        Sub SavePreparedOrders()
        Sub SaveOrderQue()

    End Interface

End Namespace
