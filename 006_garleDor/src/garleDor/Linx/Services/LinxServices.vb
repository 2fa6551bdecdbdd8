' Declares WCF service classes, each of which only inherits an add-in application base and marks
' itself per-session with concurrent calls. When LinxHost hosts an instance of one, it rewrites
' that mode to Single, so one object then serves all sessions.
Namespace garleDor.Linx.Services
    <ServiceModel.ServiceBehavior(InstanceContextMode:=ServiceModel.InstanceContextMode.PerSession, ConcurrencyMode:=ServiceModel.ConcurrencyMode.Multiple)>
    Public Class LinxRobot
        Inherits garleDor.Addin.AddInRobotApplication

    End Class

    <ServiceModel.ServiceBehavior(InstanceContextMode:=ServiceModel.InstanceContextMode.PerSession, ConcurrencyMode:=ServiceModel.ConcurrencyMode.Multiple)>
    Public Class LinxData
        Inherits garleDor.Addin.AddInDataApplication
        Public Sub New()
            MyBase.New()
            ' Each construction assigns a new GUID string, so under LinxHost the id stays the same
            ' until the services are restarted and a new instance is created.
            Me.CurrentOwnerItemGUID = Guid.NewGuid.ToString()
        End Sub
    End Class

    <ServiceModel.ServiceBehavior(InstanceContextMode:=ServiceModel.InstanceContextMode.PerSession, ConcurrencyMode:=ServiceModel.ConcurrencyMode.Multiple)>
    Public Class LinxAccount
        Inherits garleDor.Addin.AddInAccountApplication

    End Class

    <ServiceModel.ServiceBehavior(InstanceContextMode:=ServiceModel.InstanceContextMode.PerSession, ConcurrencyMode:=ServiceModel.ConcurrencyMode.Multiple)>
    Public Class LinxMonitor
        Inherits garleDor.Addin.AddInMonitorApplication

    End Class

    <ServiceModel.ServiceBehavior(InstanceContextMode:=ServiceModel.InstanceContextMode.PerSession, ConcurrencyMode:=ServiceModel.ConcurrencyMode.Multiple)>
    Public Class LinxSystemInfo
        Inherits garleDor.Addin.AddInSystemInfoApplication

    End Class

    <ServiceModel.ServiceBehavior(InstanceContextMode:=ServiceModel.InstanceContextMode.PerSession, ConcurrencyMode:=ServiceModel.ConcurrencyMode.Multiple)>
    Public Class LinxOrder
        Inherits garleDor.Addin.AddInOrderApplication

    End Class

    <ServiceModel.ServiceBehavior(InstanceContextMode:=ServiceModel.InstanceContextMode.PerSession, ConcurrencyMode:=ServiceModel.ConcurrencyMode.Multiple)>
    Public Class LinxMessaging
        Inherits garleDor.Addin.AddInMessagingApplication

    End Class
End Namespace
