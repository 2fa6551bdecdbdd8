Namespace Addin

    ''' <summary>
    ''' The common part of the AddIn*Application facades: each stands for one part of the running
    ''' program (Master.Applications.&lt;ApplicationName&gt;), which the host hands in as an object; the
    ''' LIB never references the program itself. A facade without a program answers with an error.
    ''' </summary>
    Public MustInherit Class AddInApplicationBase
        Implements Linx.API.Interfaces.ILinxServiceProviderBase

        Private _Master As Object
        Private _Host As Object

        Protected Sub New()
        End Sub

        Protected Sub New(Master As Object)
            Connect(Master)
        End Sub

        ''' <summary>The name of the part under Master.Applications that this facade stands for.</summary>
        Protected MustOverride ReadOnly Property ApplicationName As String

        ''' <summary>The owner (a Linx service instance, an add-in) on whose behalf the facade asks.</summary>
        Public Property CurrentOwnerItemGUID As String

        Public ReadOnly Property Master As Object
            Get
                Return _Master
            End Get
        End Property

        ''' <summary>The part of the program this facade forwards to.</summary>
        Protected ReadOnly Property Host As Object
            Get
                If _Host Is Nothing Then Throw New InvalidOperationException(Me.GetType.Name & " is not connected to the running program.")
                Return _Host
            End Get
        End Property

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return _Host IsNot Nothing
            End Get
        End Property

        ''' <summary>Connects the facade to the program's master (MasterApplication).</summary>
        Public Sub Connect(Master As Object)
            _Master = Master
            _Host = If(Master Is Nothing, Nothing, CallByName(CallByName(Master, "Applications", CallType.Get), ApplicationName, CallType.Get))
        End Sub

        ''' <summary>Connects a hosted service facade: the configuration carries the program's master.</summary>
        Public Overridable Sub ConnectService(c As Linx.API.Configuration.ServiceHostConfiguration) Implements Linx.API.Interfaces.ILinxServiceProviderBase.ConnectService
            Connect(If(c Is Nothing, Nothing, c.Master))
        End Sub

        ''' <summary>Disconnects a hosted service facade from the program (the host is closing).</summary>
        Public Overridable Sub DisconnectService() Implements Linx.API.Interfaces.ILinxServiceProviderBase.DisconnectService
            Connect(Nothing)
        End Sub

    End Class

End Namespace
