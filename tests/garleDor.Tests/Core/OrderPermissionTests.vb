Imports garleDor.Abstracts
Imports garleDor.Core
Imports garleDor.Security
Imports Xunit

' An order that needs the user's permission, asked for as an add-in asks (Order.RequestPermission):
' the queue pass (PermissionCheck) asks the Permissions application on the entry leg and holds the
' order; the answer (the on-screen Yes/No or the e-mail's link) or the request's timeout comes back
' to the queued root order, which the next passes send or cancel.
Public Class OrderPermissionTests

    ' Queues a practice order of one entry leg asking permission, runs the passes and returns the
    ' request the queue pass made.
    Private Shared Function Asked(m As MasterApplication, root As Order, t As PermissionRequest.EnumRequestType) As PermissionRequest
        root.Add(New Order("MSFT") With {.orderedQuantity = 100})
        root.SyncIDInfo()
        root.RequestPermission(New PermissionRequest(t))
        Dim q = m.DataManager.GetQuoteOrAdd(New Quote("MSFT"))
        q.bid = 10D : q.ask = 10.1D : q.lastTrade = 10.05D : q.IsDataReady = True
        Dim made As PermissionRequest = Nothing
        AddHandler m.Applications.Permissions.OnRequest, Sub(r) made = r
        m.Applications.Order.AddToQue(root)
        Passes(m, root.accountID)
        Return made
    End Function

    Private Shared Sub Passes(m As MasterApplication, acct As String)
        m.Applications.Order.ProcessBackGroundService()
        m.Applications.Order.ProcessAllPracticeData(acct)
    End Sub

    Private Shared Function NewRoot() As Order
        Return New Order("MSFT") With {.accountID = OrderBase.GetPracticeAccountIDShared(), .orderType = OrderBase.EnumOrderType.Template, .orderedQuantity = 100}
    End Function

    <Fact>
    Public Sub AGrantSendsTheOrderItsRequestNames()
        Dim m = NewMaster(), root = NewRoot()
        Dim request = Asked(m, root, PermissionRequest.EnumRequestType.AlertBox)
        Assert.Equal(root.ItemGUID, request.AlertSourceID)
        Assert.Empty(m.DataManager.PoolOfOrderList(root.accountID).Items)
        m.Applications.Permissions.GrantDeny(request, True)
        Passes(m, root.accountID)
        Assert.Empty(m.Applications.Permissions.Items)
        Assert.Equal(100D, m.DataManager.PoolOfOrderList(root.accountID).Items.Cast(Of OrderList).Single.orderedQuantity)
    End Sub

    <Fact>
    Public Sub ADenyCancelsTheOrder()
        Dim m = NewMaster(), root = NewRoot()
        m.Applications.Permissions.GrantDeny(Asked(m, root, PermissionRequest.EnumRequestType.AlertBox), False)
        Passes(m, root.accountID)
        Assert.True(root.MarkedForRemoval)
        Assert.Empty(m.DataManager.PoolOfOrderList(root.accountID).Items)
    End Sub

    <Fact>
    Public Sub ATimedOutRequestCancelsTheOrder()
        Dim m = NewMaster(), root = NewRoot()
        root.Permission_Pending_TimeOut_In_Minutes = 1
        Asked(m, root, PermissionRequest.EnumRequestType.AlertBox)
        root.TimeStamped = Now.AddMinutes(-2) ' two minutes pass unanswered
        Passes(m, root.accountID)
        Passes(m, root.accountID)
        Assert.Equal(PermissionRequest.EnumPermissionState.Denied, root.PermissionState)
        Assert.Empty(m.DataManager.PoolOfOrderList(root.accountID).Items)
        Assert.Empty(m.DataManager.PoolOfOrderQue(root.accountID).Items)
    End Sub

    ' An add-in's order asks by e-mail with no title (007 Buy_Manager_Simple): the request carries
    ' the order's side, quantity and symbol into the e-mail (its link and body need the program's
    ' host and WPF's resource loader, which the tests' master and Mono lack).
    <Fact>
    Public Sub AnAddinOrderAsksByEmailWithItsTitle()
        Dim m = NewMaster(), root = NewRoot()
        Dim request = Asked(m, root, PermissionRequest.EnumRequestType.Email)
        Assert.Equal("Buy 100 MSFT", request.AlertTitle)
        Assert.Same(request, m.Applications.Permissions.Items.Single)
        Assert.Equal(PermissionRequest.EnumPermissionState.Pending, root.PermissionState)
    End Sub
End Class
