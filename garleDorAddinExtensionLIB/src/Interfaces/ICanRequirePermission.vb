Namespace Interfaces

    ''' <summary>
    ''' An object that asks the user before it runs (an order).
    ''' </summary>
    Public Interface ICanRequirePermission

        Property AlertSourceID As String
        Property AlertTitle As String
        Property PermissionState As Security.PermissionRequest.EnumPermissionState
        Property PermissionRequestType As Security.PermissionRequest.EnumRequestType
    End Interface

End Namespace
