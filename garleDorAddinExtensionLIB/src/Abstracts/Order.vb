Namespace Abstracts

    ''' <summary>
    ''' An order as the trading desk manages it: a tree of legs (Orders) under a root, the
    ''' conditions that trigger or cancel it, its execution history and what the broker last
    ''' reported for it (Response*), the robot or strategy that owns it and the values its add-ins
    ''' keep (Session).
    ''' </summary>
    <Serializable()> Public Class Order
        Inherits OrderBase

        Public Property Orders As New List(Of Order)
        Public Property Conditions As New ObjectModel.ObservableCollection(Of MarketCondition)
        Public Property CancelConditions As New ObjectModel.ObservableCollection(Of MarketCondition)
        Public Property PriceConditions As New ObjectModel.ObservableCollection(Of MarketCondition)
        Public Property CustomTrigger As Addin.TriggerInput
        Public Property SymbolSelector As SymbolSelectorSetting

        <NonSerialized()> Private _Session As New Collections.Session
        Public ReadOnly Property Session As Collections.Session
            Get
                If _Session Is Nothing Then _Session = New Collections.Session
                Return _Session
            End Get
        End Property

        Public Property IsFolder As Boolean
        Public Property Message As String
        Public Property RequestPermission As Boolean
        Public Property PermissionRequestType As Security.PermissionRequest.EnumRequestType
        Public Property PlacementAttempt As Integer
        Public Property ProcessAfter As DateTime
        Public Property TimeStamped As DateTime

        Public Property ResponseExecutedPrice As Decimal
        Public Property ResponseExecutedTime As DateTime
        Public Property ResponseOrderAction As enumOrderAction
        Public Property ResponseWasCancelled As Boolean
        Public Property ResponseWasSoldSHort As Boolean
        Public Property TotalFilledOutstanding As Decimal

        Public Sub New()
        End Sub

        Public Sub New(symbol As String)
            Me.symbol = symbol
        End Sub

        ''' <summary>Adds a leg under this order, linked to it and to its root.</summary>
        Public Sub Add(e As Order)
            If e Is Nothing Then Exit Sub
            e.ParentGUID = ItemGUID
            e.RootOrderGUID = If(String.IsNullOrEmpty(RootOrderGUID), ItemGUID, RootOrderGUID)
            e.IsLinked = True
            Orders.Add(e)
        End Sub

        Public Function HasLegConditions() As Boolean
            Return Conditions IsNot Nothing AndAlso Conditions.Any
        End Function

        Public Function HasCancelConditions() As Boolean
            Return CancelConditions IsNot Nothing AndAlso CancelConditions.Any
        End Function

        Public Function HasPriceConditions() As Boolean
            Return PriceConditions IsNot Nothing AndAlso PriceConditions.Any
        End Function

        ''' <summary>Whether a condition (of the order or of one of its legs) must hold before it is placed.</summary>
        Public Function HasAnyRealConditions() As Boolean
            Return (Conditions IsNot Nothing AndAlso Conditions.Any) OrElse CustomTrigger IsNot Nothing OrElse Orders.Any(Function(o) o.HasAnyRealConditions)
        End Function

        Public Function HasFilledOrders() As Boolean
            Return OrderHistory.Any(Function(h) h.IsCompletelyFilled) OrElse Orders.Any(Function(o) o.IsCompletelyFilled OrElse o.HasFilledOrders)
        End Function

        ''' <summary>The broker order numbers of this order's history.</summary>
        Public Function AssociatedOrderNumbers() As List(Of String)
            Return OrderHistory.Where(Function(h) Not String.IsNullOrEmpty(h.orderId)).Select(Function(h) h.orderId).Distinct.ToList
        End Function

        ''' <summary>Gives every leg this order's quote (and so its symbol).</summary>
        Public Sub SyncOrderSymbol()
            For Each o In Orders
                o.Quote = Quote
                o.SyncOrderSymbol()
            Next
        End Sub

        ''' <summary>Turns the side of this order and of its legs into its reverse (entry to exit and back).</summary>
        Public Sub ConvertOrderAction()
            orderAction = GetReverseActionType(orderAction)
            For Each o In Orders
                o.ConvertOrderAction()
            Next
        End Sub

        Public Sub ReIssueClientID()
            clientOrderId = Guid.NewGuid.ToString("N")
        End Sub

        ''' <summary>Records now as the moment the order was prepared, so it is not executed outside its window.</summary>
        Public Sub TimeStamp()
            TimeStamped = Now
        End Sub

        Public Sub DropAllConditions()
            DropLegConditions()
            Conditions.Clear()
            CancelConditions.Clear()
            PriceConditions.Clear()
        End Sub

        Public Sub DropCancelConditions()
            CancelConditions.Clear()
        End Sub

        Public Sub DropLegConditions()
            For Each o In Orders
                o.DropAllConditions()
            Next
        End Sub

        Public Sub DropCustomTriggerInfo()
            CustomTrigger = Nothing
        End Sub

        Public Sub DropSession()
            Session.Clear()
        End Sub

        Public Sub DropSubOrders()
            Orders.Clear()
        End Sub

        Public Sub DropSymbolsSelector()
            SymbolSelector = Nothing
        End Sub

        Public Sub RemoveRobotInfo()
            RobotGUID = Nothing
            For Each o In Orders
                o.RemoveRobotInfo()
            Next
        End Sub

        Public Shared Function GetPracticeAccountID() As String
            Return GetPracticeAccountIDShared()
        End Function

    End Class

End Namespace
