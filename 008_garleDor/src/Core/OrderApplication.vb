' Holds per-account order data and intraday profit and loss, reading order queues, order lists and
' positions from Master.DataManager pools keyed by account ID. GetSystemStateReport walks those
' pools into a report, and GetOrders and GetQueuedOrders filter them by status. The
' CalculateWinLoss overloads split processed orders into buy and sell lists before passing them to
' a shared calculation. Results per account are cached in _IntradayValues, so repeated calls for
' one account return the same entry. Non-practice accounts take their figures from the account
' balance instead of from orders.
Imports System.Collections.Concurrent
Imports garleDor.Abstracts
Imports garleDor.Core
Imports garleDor.Data.DataContainers
Imports gs



Namespace Core
<Serializable>
Partial Public NotInheritable Class OrderApplication
    Inherits BaseApplication
    Implements garleDor.Interfaces.IAddInOrderApplicationInterface

    Private _CanProcessOrders As Boolean
    Private HasCancelAllOrdersCancelledByConditions As Boolean
    Public Event OnModifyOrder As OnModifyOrderEventHandler
    ''' <summary>
    ''' Intraday figures cached per account ID; CalculateWinLoss(acct) creates the entry on first
    ''' use and returns it on every later call.
    ''' </summary>
    Private _IntradayValues As New garleDor.Data.Collections.SimpleConcurrentDictionary(Of String, IntradayDetails)
    ''' <summary>
    ''' Account IDs waiting for intraday work; the list is built with OrderBase.IsPracticeAccount as
    ''' its constraint delegate.
    ''' </summary>
    Private _IntradayRequest As New garleDor.Data.Collections.ConcurrentListWithContraints(Of String)(Function(j) OrderBase.IsPracticeAccount(j))
    Public Event OnIntradayDetailsUpdated As OnIntradayDetailsUpdatedEventHandler
    Public Event OnRemovePracticeOrderOverLimit As OnRemovePracticeOrderOverLimitEventHandler
    Public Event OnOrderExecuted As OnOrderExecutedEventHandler
    Public Event OnOptionConfigurationSaved As OnOptionConfigurationSavedEventHandler
    Public Event OnClearPracticeOrders As OnClearPracticeOrdersEventHandler
    Public Property IgnoreOrderPlacementRequest As Boolean Implements garleDor.Interfaces.IAddInOrderApplicationInterface.IgnoreOrderPlacementRequest
    Public Event On__Internal_Only_FileSave As On__Internal_Only_FileSaveEventHandler
    Private FileSaveProcess As IDisposable

    Friend Function HasIntradayRequest() As Boolean
        ' True when at least one account ID is waiting in _IntradayRequest.
        Return _IntradayRequest.Count > 0
    End Function

    Public Sub New(ByVal e As MasterApplication)
        MyBase.New(e)
    End Sub

    Public Overrides Function GetSystemStateReport() As SystemStateReport
        Dim report = New SystemStateReport("Orders Data")
        ' One Try covers the whole gather because pools can change while they are enumerated; any
        ' exception becomes an error section in the report instead of propagating to the caller.
        Try
            '  Orders Queue 
            For Each pool As KeyValuePair(Of String, DataPool) In Master.DataManager(DataPoolManager.EnumServicesSubTypes.Order_Que)
                ' Empty pools are skipped, so only accounts with queued orders appear, one item
                ' per account, named with its key.
                If pool.Value.Items.Count > 0 Then
                    Dim orderQue As List(Of BaseAbstract) = Master.DataManager.PoolOfOrderQue(pool.Key).Items.ToList()
                    Dim Events = SuperSubBaseAbstract.CreateNewByName("Orders_Queue_ACCT_" & pool.Key)
                    orderQue.ForEach(Sub(s)
                                     End Sub)
                    report.Add(New SystemStateReportItem("Orders Queue List", Events))
                End If
            Next
            '  Orders Queue 

            For Each pool As KeyValuePair(Of String, DataPool) In Master.DataManager(DataPoolManager.EnumServicesSubTypes.OrderList)
                If pool.Value.Items.Count > 0 Then
                    Dim orderList As List(Of BaseAbstract) = Master.DataManager.PoolOfOrderList(pool.Key).Items.ToList()
                    Dim Events = SuperSubBaseAbstract.CreateNewByName("OrderList_ACCT_" & pool.Key)
                    orderList.ForEach(Sub(s)
                                      End Sub)
                    report.Add(New SystemStateReportItem("Orders List", Events))
                End If
            Next
            For Each pool As KeyValuePair(Of String, DataPool) In Master.DataManager(DataPoolManager.EnumServicesSubTypes.AccountPositions)
                If pool.Value.Items.Count > 0 Then
                    Dim orderList As List(Of BaseAbstract) = Master.DataManager.PoolOfAccountPositions(pool.Key).Items.ToList()
                    Dim Events = SuperSubBaseAbstract.CreateNewByName("AccountPositionsACCT_" & pool.Key)
                    orderList.ForEach(Sub(s)
                                      End Sub)
                    report.Add(New SystemStateReportItem("AccountPositions", Events))
                End If
            Next

        Catch ex As Exception
            ' The first error is this message and the last is the exception, and both problems are
            ' copied under an "Errors" item so they appear in the report body.
            report.Errors.Add("Unable to report state. This is most likely due to data collections changing while we gathered report. Please try again.")
            report.Errors.Add(ex)
            report.Add(New SystemStateReportItem("Errors"))
            report.Items.Last.Add(New SystemStateReportItem("Problem", report.Errors.First.Problem))
            report.Items.Last.Add(New SystemStateReportItem("Problem", report.Errors.Last.Problem))
        End Try

        Return report
    End Function

    Public Function GetOrders(ByVal Flag As String, ByVal AccountID As String) As IEnumerable(Of OrderList)
        ' Each non-null item is cast to OrderList, so an item of another type raises
        ' InvalidCastException. ToList takes a snapshot before Cast, so later pool changes do not
        ' alter the result, and status matching is exact string equality.
        Return (From item As BaseAbstract In Master.DataManager.PoolOfOrderList(AccountID).Items Where (item IsNot Nothing AndAlso CType(item, OrderList).orderStatus = Flag)).ToList().Cast(Of OrderList)
    End Function

    Public Function GetQueuedOrders(ByVal Flag As String, ByVal AccountID As String) As IEnumerable(Of Order)
        ' Same filter as GetOrders, applied to the queue pool with items cast to Order.
        Return (From item As BaseAbstract In Master.DataManager.PoolOfOrderQue(AccountID).Items Where (item IsNot Nothing AndAlso CType(item, Order).orderStatus = Flag)).ToList().Cast(Of Order)

    End Function

    Friend Function CalculateWinLoss(ByVal e As List(Of OrderList), ByVal DateMarker As Date) As IntradayDetails
        ' Only processed trades executed at or before DateMarker count, and an order that is
        ' neither closing nor opening goes in neither list.
        Dim Sells = (From s In e Where s.IsClosingTrade AndAlso (s.processed) AndAlso s.orderExecutedTime <= DateMarker).ToList
        Dim Buys = (From s In e Where s.IsOpeningTrade AndAlso (s.processed) AndAlso s.orderExecutedTime <= DateMarker).ToList
        ' Resolves to the overload taking a Date, which starts from a new IntradayDetails, so this
        ' path never touches the per-account cache.
        Return CalculateWinLoss(Buys, Sells, DateMarker)
    End Function

    Public Shared Function GetOptionsStrategyList() As List(Of OptionConfiguration)
        Dim OptionData As List(Of OptionConfiguration)
        Dim data = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceNames.ToList
        Dim Data2 As New List(Of OptionConfiguration)
        data.Where(Function(s) s IsNot Nothing AndAlso s.Contains("OptionOrderType")).ToList.ForEach(Sub(f)
                                                                                                         End Sub)
        ' Files come from the Options subfolder and are matched when the full path contains
        ' "OptionOrderType", with case-sensitive matching.
        For Each fs In System.IO.Directory.GetFiles(MasterHolder.GetMaster.Applications.IO.GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.Options)).Where(Function(s) s.Contains("OptionOrderType"))
            Dim Config As New OptionConfiguration
            ' Nothing here catches a read or parse failure, so one bad file stops the whole load.
            Config.LoadFromXMLPart(IO.File.ReadAllText(fs))
            Data2.Add(Config)
        Next
        ' Sorted by Title, so callers get an order that does not depend on directory listing
        ' order.
        OptionData = Data2.OrderBy(Function(o) o.Title).ToList()
        Return OptionData
    End Function

    Friend Function CalculateWinLoss(ByVal acct As String) As IntradayDetails
        Dim Values As New IntradayDetails()
        Try
            ' Creating the entry on the first call lets the baseline captured below persist
            ' between calls.
            If _IntradayValues.ContainsKey(acct) = False Then _IntradayValues.Add(acct, New IntradayDetails)
            Values = _IntradayValues(acct)
            If AccountBase.IsPracticeAccount(acct) Then
                Dim Sells As New List(Of OrderList)
                Dim Buys As New List(Of OrderList)
                ' Okay we need to be weary when the order fails to connect but will still have an order ID.
                'These orders if still not connected by the end of the day will mimic as though they have cancelled so we need to omit those orders
                Dim Query = From s In Master.DataManager.PoolOfOrderList(acct).Items Where CType(s, OrderList) IsNot Nothing AndAlso CType(s, OrderList).processed AndAlso
                            CType(s, OrderList).ProcessedQuantityComplete = False Order By CType(s, OrderList).orderExecutedTime
                ' Only processed orders whose quantity is not yet complete feed the calculation,
                ' in order of execution time.
                Dim OrdeData As List(Of BaseAbstract) = Query.ToList
                ' With no such orders, the cached values are returned unchanged.
                If OrdeData.Any = False Then
                    Return Values
                End If
                For Each item In OrdeData
                    Dim Ord As OrderList = CType(item, OrderList)
                    ' IsEnteringTrade alone decides the side, and every other order counts as a
                    ' sell, unlike the date overload, which requires IsClosingTrade.
                    If Ord.IsEnteringTrade Then
                        Buys.Add(Ord)
                    Else
                        Sells.Add(Ord)
                    End If
                Next
                ' The cached Values is passed in instead of a new instance, and the overload's
                ' return value is not used.
                CalculateWinLoss(Buys, Sells, Values)
            Else

                ' Non-practice accounts take their figures from the account balance; a null
                ' balance leaves the cached values unchanged.
                Dim Balance = Master.Applications.Account.GetAccountBalance(acct)
                If Balance IsNot Nothing Then
                    If _IntradayValues.ContainsKey(acct) Then Values = _IntradayValues(acct)
                    ' The first balance becomes the baseline. For example, a net value of 10,000
                    ' on the first call gives Initial 10,000 and Intraday 0, and 10,250 later
                    ' gives Intraday 250. A baseline of exactly 0.0 counts as unset and is
                    ' captured again on the next call.
                    If Values.InitialMarketValue = 0.0 Then Values.InitialMarketValue = Balance.netAccountValue
                    With Values
                        .CurrentMarketValue = Balance.netAccountValue
                        .IntradayMarketValue = Balance.netAccountValue - .InitialMarketValue
                    End With
                Else

                End If

            End If
        Catch ex As Exception
            ' Rethrowing with Throw keeps the original stack trace.
            Throw
        End Try
        Return Values
    End Function

    Friend Function CalculateWinLoss(ByVal Buys As List(Of OrderList), ByVal Sells As List(Of OrderList), ByVal Lastprocessed As Date) As IntradayDetails
        ' Each call builds new details, so results from this overload are never cached.
        Dim Details = New IntradayDetails()
        Return CalculateWinLoss(Buys, Sells, Details)
    End Function

End Class

End Namespace
