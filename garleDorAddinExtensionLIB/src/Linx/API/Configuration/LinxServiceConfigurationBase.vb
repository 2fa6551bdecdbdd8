Imports System.ServiceModel

Namespace Linx.API.Configuration

    ''' <summary>
    ''' What the Linx host and its clients share: where the services listen (Host, "name:port") and
    ''' the binding that carries them. Both sides build the binding with CreateBinding, so they
    ''' match when they are given the same values.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class LinxServiceConfigurationBase

        Public Enum EnumBindingType
            net_tcp_binding
            net_pipe_binding
            TCPWithSecurity
        End Enum

        ''' <summary>The pool, buffer and received-message size the settings start with (2 MB).</summary>
        Public Const DefaultSizes As Integer = 2048 * 1024

        Public Property Host As String = "localhost:9000"
        Public Property BindingType As EnumBindingType = EnumBindingType.TCPWithSecurity
        Public Property HttpGetEnabled As Boolean
        Public Property HttpsGetEnabled As Boolean
        Public Property MaxBufferPoolSize As Integer = DefaultSizes
        Public Property MaxBufferSize As Integer = DefaultSizes
        Public Property MaxConnections As Integer = 25
        Public Property MaxReceivedMessageSize As Integer = DefaultSizes

        ''' <summary>
        ''' The binding for BindingType with the configured sizes: net.pipe, or net.tcp with
        ''' transport security (TCPWithSecurity) or none (net_tcp_binding).
        ''' </summary>
        Public Function CreateBinding() As Channels.Binding
            If BindingType = EnumBindingType.net_pipe_binding Then
                Dim pipe As New NetNamedPipeBinding()
                pipe.MaxBufferPoolSize = MaxBufferPoolSize
                pipe.MaxBufferSize = MaxBufferSize
                pipe.MaxConnections = MaxConnections
                pipe.MaxReceivedMessageSize = MaxReceivedMessageSize
                Return pipe
            End If

            Dim tcp As New NetTcpBinding(If(BindingType = EnumBindingType.TCPWithSecurity, SecurityMode.Transport, SecurityMode.None))
            tcp.MaxBufferPoolSize = MaxBufferPoolSize
            tcp.MaxBufferSize = MaxBufferSize
            tcp.MaxConnections = MaxConnections
            tcp.MaxReceivedMessageSize = MaxReceivedMessageSize
            Return tcp
        End Function

    End Class

End Namespace
