Namespace Security

    ''' <summary>
    ''' A request to the user to allow an action (placing an order). The request type says how the
    ''' user is asked: OnceOnly (the default) by e-mail and on screen, Email only by e-mail,
    ''' AlertBox only on screen. The host (PermissionsApplication) sends it and records the answer.
    ''' </summary>
    <Serializable()> Public Class PermissionRequest : Inherits Abstracts.BaseAbstract
        Implements Interfaces.IAlert

        Public Enum EnumRequestType
            NoneSet = 0
            NotDefined = NoneSet
            OnceOnly = 1
            Email = 2
            AlertBox = 3
        End Enum

        Public Enum EnumPermissionState
            None = 0
            Required
            Requested
            Pending
            Open
            Granted
            Denied
            TimedOut
        End Enum

        Public Enum EnumOrigin
            Trading_Order = 0
            Remote
        End Enum

        Public Sub New()
        End Sub

        Public Sub New(RequestType As EnumRequestType)
            Me.PermissionRequestType = RequestType
        End Sub

        Public Property PermissionRequestType As EnumRequestType
        Public Property PermissionState As EnumPermissionState
        Public Property Origin As EnumOrigin = EnumOrigin.Trading_Order
        Public Property AlertSourceID As String Implements Interfaces.IAlert.AlertSourceID
        Public Property AlertTitle As String
        Public Property AccountID As String

        Public ReadOnly Property IsEmailType As Boolean
            Get
                Return PermissionRequestType = EnumRequestType.OnceOnly OrElse PermissionRequestType = EnumRequestType.Email
            End Get
        End Property

        Public ReadOnly Property IsAlertBoxType As Boolean
            Get
                Return PermissionRequestType = EnumRequestType.OnceOnly OrElse PermissionRequestType = EnumRequestType.AlertBox
            End Get
        End Property

    End Class

End Namespace
