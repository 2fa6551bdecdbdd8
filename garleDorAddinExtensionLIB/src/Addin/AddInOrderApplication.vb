Namespace Addin

    ''' <summary>
    ''' The program's order services for add-ins (e.garleDor.Order): the orders a run belongs to,
    ''' placing and cancelling, closing positions and order data points. Every call goes to the
    ''' program's order part by name: its contract (IAddInOrderApplicationInterface) names a type of
    ''' the program and so lives in the program.
    ''' </summary>
    Public Class AddInOrderApplication : Inherits AddInApplicationBase : Implements Interfaces.LinxOrder

        ''' <summary>The data points of an account, its positions and the orders linked to a run.</summary>
        Public Enum EnumOrderDatPointType
            ''' <summary>
            ''' Members after this one have no explicit value, so each is one more than the one
            ''' before. For example, Executed_Average_Price is 1, OPEN_ORDERS is 4 and
            ''' ALL_POSITIONS_QUANTITY is 45. Inserting or reordering members shifts every later
            ''' number, so new members belong at the end.
            ''' </summary>
            Market_Value = 0
            Executed_Average_Price
            Current_Number_Of_Shares
            ALL_SIDES_QUANTITY_TRADED
            OPEN_ORDERS
            OPEN_ENTERING_ORDERS
            OPEN_EXITING_ORDERS
            LINKED_ORDERS_COUNT
            LINKED_OPEN_ORDERS_COUNT
            LINKED_OPEN_ORDERS_COUNT_ENTERING
            ALL_PL_DOLLAR
            LINKED_CURRENT_PRICE_VS_ENTRY_RISK_PCT
            LINKED_CURRENT_PRICE_VS_ENTRY_RISK_DOLLAR
            LINKED_CURRENT_PRICE_VS_ENTRY_RISK_PLAIN_TEXT
            LINKED_LASTEST_PRICE_VS_Modify_ENTRY_RISK_PCT
            LINKED_LASTEST_PRICE_VS_Modify_ENTRY_RISK_DOLLAR
            LINKED_LASTEST_PRICE_VS_Modify_RISK_PLAIN_TEXT
            OPEN_POSITION_COUNT
            LINKED_LIVE_ENTERING_ORDER_COUNT
            LINKED_DEAD_ENTERING_ORDER_COUNT
            GET_LINKED_POSITION_PNL_PERCENT
            GET_LINKED_POSITION_SIZE
            GET_LINKED_POSITION_PNL_DOLLAR
            GET_LINKED_POSITION_AVERAGE_PRICE
            LINKED_PL_DOLLAR
            LINKED_PL_PCT
            LINKED_POSITION_COUNT
            ALL_CLOSED_ENTERING_ORDERS_COUNT
            ALL_CLOSED_EXITING_ORDERS_COUNT
            OPTIONS_UNREALIZED_DOLLAR
            CALLS_UNREALIZED_DOLLAR
            PUTS_UNREALIZED_DOLLAR
            SHARES_UNREALIZED_DOLLAR
            LONG_POSITION_PL_DOLLAR
            SHORT_POSITION_PL_DOLLAR
            LONG_OPTIONS_PL_DOLLAR
            SHORT_OPTIONS_PL_DOLLAR
            OPTIONS_QUANTITY
            CALLS_QUANTITY
            PUTS_QUANTITY
            LONG_CALLS_QUANTITY
            SHORT_CALLS_QUANTITY
            LONG_PUTS_QUANTITY
            SHORT_PUTS_QUANTITY
            SHARES_QUANTITY
            ALL_POSITIONS_QUANTITY
        End Enum

        Public Sub New()
        End Sub

        Public Sub New(Master As Object)
            MyBase.New(Master)
        End Sub

        Protected Overrides ReadOnly Property ApplicationName As String
            Get
                Return "Order"
            End Get
        End Property

#Region "Orders of the run"

        ''' <summary>The root order of the order a run belongs to.</summary>
        Public Function GetAssociatedRootOrder(e As Abstracts.OrderProxy) As Abstracts.Order
            ' The class implements no contract with these members, so every member calls Host by
            ' name. A member the program's part lacks fails only when the call runs, and CType
            ' then checks the result type.
            Return CType(Host.GetAssociatedRootOrder(e), Abstracts.Order)
        End Function

        ''' <summary>The order a run belongs to, found through its root (the program's GetOrderFromOrderHistory).</summary>
        Public Function GetAssociatedOrder(e As Abstracts.OrderProxy) As Abstracts.Order
            ' This calls the program's GetOrderFromOrderHistory, not a member named
            ' GetAssociatedOrder. Renaming either side therefore breaks the call only at run time.
            Return CType(Host.GetOrderFromOrderHistory(e), Abstracts.Order)
        End Function

        Public Function GetOrderList(AccountID As String) As List(Of Abstracts.OrderList)
            Return CType(Host.GetOrderList(AccountID), List(Of Abstracts.OrderList))
        End Function

        Public Function GetOrderQueueUsingFunction(AccountID As String, f As Func(Of Abstracts.Order, Boolean)) As List(Of Abstracts.Order)
            ' The predicate is passed on as it is. The program's part decides which orders it is
            ' tested against.
            Return CType(Host.GetOrderQueueUsingFunction(AccountID, f), List(Of Abstracts.Order))
        End Function

        Public Function GetOrderDataPoint(e As Arguments.OrderDataPointArgument) As Response.GenericResponse(Of Decimal)
            Return CType(Host.GetOrderDataPoint(e), Response.GenericResponse(Of Decimal))
        End Function

#End Region

#Region "Placing"

        Public Function PlaceOrder(o As Abstracts.Order) As Response.GenericResponse(Of Abstracts.Order)
            Return CType(Host.PlaceOrder(o), Response.GenericResponse(Of Abstracts.Order))
        End Function

        Public Function PlaceOrders(o As List(Of Abstracts.Order)) As Response.GenericResponse(Of Abstracts.Order)
            ' The whole list goes to the program in one call, and a single response comes back,
            ' typed like PlaceOrder's.
            Return CType(Host.PlaceOrders(o), Response.GenericResponse(Of Abstracts.Order))
        End Function

#End Region

#Region "Cancelling and clearing"

        Public Function CancelOrderInOrderQueue(o As Abstracts.Order) As Response.BasicResponse
            ' This cancels by order object. The ByOrderID overload below takes the account and an
            ' item GUID instead, for callers that hold only identifiers.
            Return CType(Host.CancelOrderInOrderQueue(o), Response.BasicResponse)
        End Function

        Public Function CancelOrderInOrderQueueByOrderID(AccountID As String, ItemGUID As String) As Response.BasicResponse
            Return CType(Host.CancelOrderInOrderQueueByOrderID(AccountID, ItemGUID), Response.BasicResponse)
        End Function

        Public Function CancelOrderInOrderListByOrderIDWithRootOption(AccountID As String, OrderID As String, CancelRootOrder As Boolean) As Response.BasicResponse
            ' The CancelRootOrder flag is passed through as given; this class adds no rule of its
            ' own.
            Return CType(Host.CancelOrderInOrderListByOrderIDWithRootOption(AccountID, OrderID, CancelRootOrder), Response.BasicResponse)
        End Function

        Public Function CancelOrdersInOrderListBySymbol(AccountID As String, Symbol As String, CancelRootOrder As Boolean) As Response.BasicResponse
            Return CType(Host.CancelOrdersInOrderListBySymbol(AccountID, Symbol, CancelRootOrder), Response.BasicResponse)
        End Function

        Public Function CancelAllOrders(AccountID As String) As Response.BasicResponse
            Return CType(Host.CancelAllOrders(AccountID), Response.BasicResponse)
        End Function

        Public Function ClearOrdersListPerAccount(AccountID As String) As Response.BasicResponse
            Return CType(Host.ClearOrdersListPerAccount(AccountID), Response.BasicResponse)
        End Function

        Public Function ClearOrdersListForAllAccounts() As Response.BasicResponse
            ' This is the only cancel or clear member here without an account parameter.
            Return CType(Host.ClearOrdersListForAllAccounts(), Response.BasicResponse)
        End Function

#End Region

#Region "Positions"

        Public Function CloseAllOpenPositions(AccountID As String) As Response.BasicResponse
            ' The Close members take only an account ID. The program's part decides which
            ' positions count as winners, losers, long shares or short shares.
            Return CType(Host.CloseAllOpenPositions(AccountID), Response.BasicResponse)
        End Function

        Public Function CloseAllWinners(AccountID As String) As Response.BasicResponse
            Return CType(Host.CloseAllWinners(AccountID), Response.BasicResponse)
        End Function

        Public Function CloseAllLosers(AccountID As String) As Response.BasicResponse
            Return CType(Host.CloseAllLosers(AccountID), Response.BasicResponse)
        End Function

        Public Function CloseAllSharesLong(AccountID As String) As Response.BasicResponse
            Return CType(Host.CloseAllSharesLong(AccountID), Response.BasicResponse)
        End Function

        Public Function CloseAllSharesShort(AccountID As String) As Response.BasicResponse
            Return CType(Host.CloseAllSharesShort(AccountID), Response.BasicResponse)
        End Function

        Public Function GetAccountPositionsPerAccountID(AccountID As String) As List(Of Abstracts.AccountPosition)
            ' Each GetAccountPositions member returns a list cast from the program's result. A
            ' Nothing result stays Nothing, so check it before iterating.
            Return CType(Host.GetAccountPositionsPerAccountID(AccountID), List(Of Abstracts.AccountPosition))
        End Function

        Public Function GetAccountPositionsPerSymbol(AccountID As String, Symbol As String) As List(Of Abstracts.AccountPosition)
            Return CType(Host.GetAccountPositionsPerSymbol(AccountID, Symbol), List(Of Abstracts.AccountPosition))
        End Function

        Public Function GetAccountPositionsBySymbol(AccountID As String, p As List(Of Tuple(Of String, Abstracts.AccountPosition.EnumLongShort))) As List(Of Abstracts.AccountPosition)
            ' Each tuple pairs a symbol with a long or short side, so one call can ask for several
            ' symbol and side combinations.
            Return CType(Host.GetAccountPositionsBySymbol(AccountID, p), List(Of Abstracts.AccountPosition))
        End Function

        Public Function GetAccountPositionsBySymbolUsingRootOrder(AccountID As String, RootOrder As Abstracts.Order) As List(Of Abstracts.AccountPosition)
            ' This takes a root order rather than symbols. GetAssociatedRootOrder above gives such
            ' a root from an OrderProxy.
            Return CType(Host.GetAccountPositionsBySymbolUsingRootOrder(AccountID, RootOrder), List(Of Abstracts.AccountPosition))
        End Function

#End Region

    End Class

End Namespace
