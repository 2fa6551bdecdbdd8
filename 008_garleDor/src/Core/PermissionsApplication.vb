' Tracks permission requests from objects implementing ICanRequirePermission, storing them in the
' inherited Items and announcing them through events and activity alerts. For email-type requests
' it sends a templated message with grant and deny links and starts a PermissionWorkerItem that
' polls a status URL on a timer. A numeric Granted or Denied reply flows through
' ReportRemotePermissionDowloadAttempt to GrantDeny. GrantDeny removes the stored request and
' stops workers for the same alert source. One shared lock guards both Items and the worker list.
Imports garleDor.Abstracts
Imports garleDor.Interfaces
Imports garleDor.Security
Imports garleDor.Tools
Imports System.Net

Namespace Core

    <Serializable>
    Public NotInheritable Class PermissionsApplication
        Inherits GenericItemsApplication

        Public Enum EnumPermissionPolicy
            NoneSet
            Granted
            Denied
        End Enum

        Public Delegate Sub OnRequestEventHandler(ByVal r As PermissionRequest)
        Public Event OnRequest As OnRequestEventHandler

        Public Delegate Sub OnRemotePermissionAppliedEventHandler(ByVal permissionRequest As PermissionRequest, ByVal t As PermissionsApplication.EnumPermissionPolicy)
        Public Event OnRemotePermissionApplied As OnRemotePermissionAppliedEventHandler

        Private Shared ReadOnly _itemsLock As New Object

        Public Delegate Sub OnPermissionRequestTimeOutEventHandler(p1 As String)
        Public Event OnPermissionRequestTimeOut As OnPermissionRequestTimeOutEventHandler

        Public Sub New(m As MasterApplication, d As IOApplication.EnumDataStore)
            MyBase.New(m, d)
        End Sub

        Public Overrides Sub Start()
            MyBase.Start()
        End Sub

        Friend Overrides Sub ProcessForegroundServices()

        End Sub

        ''' <summary>
        ''' A NoneSet request type on the source object becomes OnceOnly before being copied, so
        ''' requests from this overload never carry NoneSet.
        ''' </summary>
        Public Sub RequestPermission(o As ICanRequirePermission, AccountID As String)
            Dim r As New Security.PermissionRequest
            If o.PermissionRequestType = Security.PermissionRequest.EnumRequestType.NoneSet Then
                o.PermissionRequestType = Security.PermissionRequest.EnumRequestType.OnceOnly
            End If
            RequestPermission(o, r, AccountID)
        End Sub

        ''' <summary>
        ''' Fills r from the source object and marks the object Requested. It then stores r, raises
        ''' OnRequest and emails if needed, and saves only after those steps.
        ''' </summary>
        Public Sub RequestPermission(o As ICanRequirePermission, r As PermissionRequest, AccountID As String)

            r.AlertSourceID = o.AlertSourceID
            r.AccountID = AccountID
            o.PermissionState = PermissionRequest.EnumPermissionState.Requested
            r.PermissionRequestType = o.PermissionRequestType
            r.AlertTitle = o.AlertTitle

            SyncLock _itemsLock
                Items.Add(r)
            End SyncLock

            RaiseEvent OnRequest(r)

            If r.IsEmailType Then
                RequestPermissionViaEmail(o, r)
            End If

            Master.Applications.Messaging.AlertActivity(ActivityEvent.EnumActivityEventType.PermissionRequested)

            SyncLock _itemsLock
                SaveItems()
            End SyncLock

        End Sub

        ''' <summary>
        ''' Trading-order requests are first passed to the order application; other origins get only
        ''' the bookkeeping below. If no item matches ItemGUID, nothing is removed but the items are
        ''' still saved. Workers whose original request shares d's AlertSourceID are stopped, which
        ''' makes them expired.
        ''' </summary>
        Public Sub GrantDeny(d As Security.PermissionRequest, e As Boolean)

            Select Case d.Origin

                Case Security.PermissionRequest.EnumOrigin.Trading_Order

                    Master.Applications.Order.GrantDeny(d, e)

            End Select

            SyncLock _itemsLock
                Dim i = Items.Where(Function(o) o.ItemGUID = d.ItemGUID).FirstOrDefault

                If i IsNot Nothing Then

                    Items.Remove(i)

                End If

                SaveItems()

                If _PermissionWorkerItems IsNot Nothing Then
                    _PermissionWorkerItems.ToList.ForEach(Sub(o) If o.OrignalRequest.AlertSourceID = d.AlertSourceID Then o.StopProcess())
                End If
            End SyncLock

            If e Then
                Master.Applications.Messaging.AlertActivity(ActivityEvent.EnumActivityEventType.PermissionGranted)
            Else
                Master.Applications.Messaging.AlertActivity(ActivityEvent.EnumActivityEventType.PermissionDenied)
            End If
        End Sub

        Private Sub RequestPermissionViaEmail(o As ICanRequirePermission, r As Security.PermissionRequest)
            Dim body As String = r.AlertTitle.Replace(vbCrLf, "<br/>")
            Dim messageID As String = Guid.NewGuid.ToString

            ' The three links share this base query. Grant appends N=1&P=1, deny appends N=2&P=1,
            ' and the worker polls with P=2. M and V get fresh GUIDs for each email.
            Dim url As String = String.Format("{0}/ws/OrderPermissions/OrderPermission.aspx?z=0", Master.GetHost)
            url += String.Format("&A={0}", r.AlertSourceID)
            url += String.Format("&O={0}", CInt(r.Origin))
            url += String.Format("&C={0}", Master.CurrentUser.ID)
            url += String.Format("&T={0}", Now.Ticks)
            url += String.Format("&S={0}", Master.SessionID)
            url += String.Format("&M={0}", messageID)
            url += String.Format("&V={0}", Guid.NewGuid.ToString)

            Dim grantUrl As String = url & "&N=1&P=1"
            Dim denyUrl As String = url & "&N=2&P=1"

            body = ToolSet.LoadLocalStringResource("/;component/Resources/EmailTemplate/OrderPermissionRequest.html")

            ' The title is HTML-encoded before CRLFs become <br/>, so the inserted break tags stay
            ' markup while markup in the title is escaped.
            body = body.Replace("XBODYX", WebUtility.HtmlEncode(r.AlertTitle).Replace(vbCrLf, "<br/>"))
            body = body.Replace("XGRANTX", grantUrl)
            body = body.Replace("XDENYX", denyUrl)

            Master.Applications.Messaging.SendBrandedEmail(
                                                     String.Format("garleDor : {0} Permission Request", r.Origin.ToString.Replace("_", " ")),
                                                      body,
                                                      Master.Applications.Config.Email.Email_From,
                                                      Master.Applications.Config.Email.Email_To)

            ' 36 attempts at 5000 ms give about 36 × 5 s = 180 s of polling, plus download time,
            ' because the timer is paused while each download runs.
            Dim worker As New PermissionWorkerItem With {.URL = url & "&P=2", .Attempts = 36, .Parent = Me}
            worker.Clock.Interval = 5000
            SyncLock _itemsLock
                PermissionWorkerItems.Add(worker)
            End SyncLock
            worker.Start()

            ' GrantDeny and OnRemotePermissionApplied later receive this copy, and its
            ' AlertSourceID is what GrantDeny matches to stop workers.
            worker.OrignalRequest = DirectCast(r.Copy, Security.PermissionRequest)

            RemoveExipredPermissionWorkerItems()
        End Sub

        Private _PermissionWorkerItems As List(Of PermissionWorkerItem)
        Private ReadOnly Property PermissionWorkerItems As List(Of PermissionWorkerItem)
            Get
                If _PermissionWorkerItems Is Nothing Then _PermissionWorkerItems = New List(Of PermissionWorkerItem)
                Return _PermissionWorkerItems
            End Get
        End Property

        ''' <summary>
        ''' Only numeric replies count. "1" maps to Granted and "2" to Denied; either one stops this
        ''' worker, calls GrantDeny with True or False, and raises OnRemotePermissionApplied. "0"
        ''' (NoneSet) or any other number leaves polling running.
        ''' </summary>
        Public Sub ReportRemotePermissionDowloadAttempt(e As String, p As PermissionWorkerItem)

            If IsNumeric(e) Then
                Select Case CType(e, EnumPermissionPolicy)
                    Case EnumPermissionPolicy.NoneSet
                    Case EnumPermissionPolicy.Granted, EnumPermissionPolicy.Denied
                        p.StopProcess()
                        GrantDeny(p.OrignalRequest, CType(CType(e, EnumPermissionPolicy) = EnumPermissionPolicy.Granted, Boolean))
                        RaiseEvent OnRemotePermissionApplied(p.OrignalRequest, CType(e, EnumPermissionPolicy))
                End Select
            End If

        End Sub

        Public Sub RemoveExipredPermissionWorkerItems()
            SyncLock _itemsLock
                If _PermissionWorkerItems IsNot Nothing Then
                    ' Iterating a ToList snapshot lets expired workers be disposed and removed
                    ' from the underlying list inside the loop.
                    _PermissionWorkerItems.ToList.ForEach(
                        Sub(w As PermissionWorkerItem)
                            If w.IsExpired Then
                                w.Dispose()
                                _PermissionWorkerItems.Remove(w)
                            End If
                        End Sub)
                End If
            End SyncLock
        End Sub

        Public Sub TimedOut(o As ICanRequirePermission)
            RaiseEvent OnPermissionRequestTimeOut(o.AlertSourceID)
        End Sub
    End Class

    ''' <summary>
    ''' Each timer tick pauses the timer and starts one asynchronous download; each completed
    ''' download re-arms the timer until attempts reach zero or StopProcess is called.
    ''' </summary>
    Public NotInheritable Class PermissionWorkerItem
        Private WithEvents _w As New WebClient
        Private WithEvents _t As New Timers.Timer
        Friend URL As String
        Friend Attempts As Integer
        Private _Stopped As Boolean
        Public Property Parent As PermissionsApplication

        Public Property OrignalRequest As Security.PermissionRequest

        Public Sub Dispose()
            Me.Stop()
            Parent = Nothing
            OrignalRequest = Nothing
            Client.CancelAsync()
            _w = Nothing
            _t = Nothing
        End Sub

        Friend ReadOnly Property Client As WebClient
            Get
                If _w Is Nothing Then
                    _w = New WebClient
                End If
                Return _w
            End Get
        End Property

        Friend ReadOnly Property Clock As Timers.Timer
            Get
                If _t Is Nothing Then _t = New Timers.Timer
                Return _t
            End Get
        End Property

        Public Sub ReStart()
            _Stopped = False
            Start()
        End Sub

        Public Sub Start()
            Clock.Start()
        End Sub

        ''' <summary>
        ''' Stop only pauses the timer, whereas this also sets the flag that makes IsExpired true;
        ''' ReStart clears it.
        ''' </summary>
        Public Sub StopProcess()
            Me.Stop()
            _Stopped = True
        End Sub

        Public Sub [Stop]()
            Clock.Stop()
        End Sub

        Public Function IsExpired() As Boolean
            Return Me.Attempts = 0 OrElse _Stopped
        End Function

        ''' <summary>
        ''' Stopping first prevents another tick while the download is outstanding. Attempts drops
        ''' once per request, and the clamp keeps it at zero or above.
        ''' </summary>
        Private Sub _t_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _t.Elapsed
            Me.Stop()
            If Attempts > 0 Then
                Client.DownloadStringAsync(New Uri(URL))
                Attempts = Attempts - 1
                If Attempts <= 0 Then
                    Attempts = 0
                End If
            End If
        End Sub

        ''' <summary>
        ''' Cancelled or failed downloads are not reported but still re-arm the timer while attempts
        ''' remain, so a failed download just uses up one attempt.
        ''' </summary>
        Private Sub _w_DownloadStringCompleted(sender As Object, e As System.Net.DownloadStringCompletedEventArgs) Handles _w.DownloadStringCompleted
            If Not e.Cancelled AndAlso e.Error Is Nothing Then
                Parent.ReportRemotePermissionDowloadAttempt(e.Result, Me)
            End If

            If Not IsExpired() Then
                Start()
            End If

        End Sub

    End Class

End Namespace
