Imports System.ServiceModel
Imports garleDor.Linx.API.Configuration

Namespace Linx.Utility

    ''' <summary>
    ''' What the Linx host and client agree on: the address of each service and which types are
    ''' services and contracts.
    ''' </summary>
    Public NotInheritable Class LinxUtility

        ''' <summary>
        ''' The services by their short name (the host's class and the client's contract share it).
        ''' A service listens on the configured port plus its index here: two net.tcp hosts can't
        ''' share a port under every runtime. Append only, so the ports stay.
        ''' </summary>
        Private Shared ReadOnly ServiceNames As String() = {"LinxMonitor", "LinxSystemInfo", "LinxMessaging", "LinxOrder", "LinxRobot", "LinxData", "LinxAccount"}

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The address of the service t (a service class or its contract), computed the same on both
        ''' sides from c.Host ("name:port") and t's short name, e.g. net.tcp://localhost:9001/garleDor/Linx/LinxSystemInfo.
        ''' </summary>
        Public Shared Function GetServiceFullAddress(c As LinxServiceConfigurationBase, t As Type) As String
            Dim index As Integer = Array.IndexOf(ServiceNames, t.Name)
            If index < 0 Then Throw New ArgumentException(t.FullName & " is not a Linx service.", "t")

            Dim hostUri As New Uri("net.tcp://" & c.Host)
            If c.BindingType = LinxServiceConfigurationBase.EnumBindingType.net_pipe_binding Then
                Return String.Format("net.pipe://{0}/garleDor/Linx/{1}", hostUri.Host, t.Name)
            End If
            Return String.Format("net.tcp://{0}:{1}/garleDor/Linx/{2}", hostUri.Host, hostUri.Port + index, t.Name)
        End Function

        ''' <summary>
        ''' True for a class the host can serve: concrete, a Linx service provider, with at least one
        ''' service contract that has operations.
        ''' </summary>
        Public Shared Function IsLinxServiceObject(t As Type) As Boolean
            Return t.IsClass AndAlso Not t.IsAbstract AndAlso
                GetType(API.Interfaces.ILinxServiceProviderBase).IsAssignableFrom(t) AndAlso
                GetServiceContracts(t).Any()
        End Function

        ''' <summary>
        ''' The service contracts t implements that have operations, most derived only (a contract
        ''' inherited by another is served through it): one endpoint each.
        ''' </summary>
        Public Shared Function GetServiceContracts(t As Type) As List(Of Type)
            Dim contracts = t.GetInterfaces().Where(Function(i) IsServiceContract(i)).ToList()
            Return contracts.Where(Function(i) Not contracts.Any(Function(o) o IsNot i AndAlso i.IsAssignableFrom(o)) AndAlso
                                       i.GetInterfaces().Concat({i}).Any(Function(ci) IsServiceContract(ci) AndAlso
                                           ci.GetMethods().Any(Function(m) m.IsDefined(GetType(OperationContractAttribute), False)))).ToList()
        End Function

        Private Shared Function IsServiceContract(t As Type) As Boolean
            Return t.IsDefined(GetType(ServiceContractAttribute), False)
        End Function

    End Class

End Namespace
