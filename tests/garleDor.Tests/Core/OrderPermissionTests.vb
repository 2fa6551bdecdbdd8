Imports garleDor.Abstracts
Imports garleDor.Core
Imports garleDor.Security
Imports Xunit

' An order that needs the user's permission: OrderApplication.PermissionRequestCheck asks the
' Permissions application for it, and the answer (the on-screen Yes/No or the e-mail's link) comes
' back through Permissions.GrantDeny to the queued order the request names.
Public Class OrderPermissionTests

    ' A queued root order whose entry leg asks on screen, as PermissionCheck hands the leg on.
    Private Shared Function RequestFor(m As MasterApplication, root As Order) As PermissionRequest
        Dim leg As New Order("MSFT") With {.orderAction = OrderBase.enumOrderAction.Buy, .PermissionRequestType = PermissionRequest.EnumRequestType.AlertBox}
        root.Add(leg)
        m.DataManager.PoolOfOrderQue(root.accountID).Items.Add(root)
        Dim made As PermissionRequest = Nothing
        AddHandler m.Applications.Permissions.OnRequest, Sub(r) made = r
        leg.AlertSourceID = leg.RootOrderGUID
        m.Applications.Permissions.RequestPermission(leg, root.accountID)
        Assert.Equal(PermissionRequest.EnumPermissionState.Requested, leg.PermissionState)
        Return made
    End Function

    <Fact>
    Public Sub AGrantReleasesTheOrderItsRequestNames()
        Dim m = NewMaster()
        Dim root As New Order("MSFT") With {.accountID = "12345", .PermissionRequestType = PermissionRequest.EnumRequestType.AlertBox}
        Dim request = RequestFor(m, root)
        Assert.Equal(root.ItemGUID, request.AlertSourceID)
        Assert.False(root.HasPermission)
        m.Applications.Permissions.GrantDeny(request, True)
        Assert.True(root.HasPermission)
        Assert.False(root.MarkedForRemoval)
        Assert.Empty(m.Applications.Permissions.Items)
    End Sub

    <Fact>
    Public Sub ADenyCancelsTheOrder()
        Dim m = NewMaster()
        Dim root As New Order("MSFT") With {.accountID = "12345", .PermissionRequestType = PermissionRequest.EnumRequestType.AlertBox}
        m.Applications.Permissions.GrantDeny(RequestFor(m, root), False)
        Assert.False(root.HasPermission)
        Assert.True(root.MarkedForRemoval)
    End Sub
End Class
